/*
 * String constants naming the commands the host accepts. Each value must equal, character for
 * character, the inputCommand text sent by the browser.
 */
namespace SyveTo.Browser.Extension.Input
{
    /// <summary>
    /// Run switches on these constants, and C# string switches compare ordinally and
    /// case-sensitively. Renaming a value therefore changes the wire protocol, and a new constant
    /// needs its own case in Run before it is dispatched.
    /// </summary>
    class InputTypeCommand
    {
        public const string AssinarICP = "AssinarICP";
        public const string ConferirPKCS7 = "ConferirPKCS7";
        public const string EscolherArquivo = "EscolherArquivo";
        public const string AssinarStringLogin = "AssinarStringLogin";
        public const string AssinarString = "AssinarString";
        public const string EscolherDocumento = "EscolherDocumento";
        public const string MostrarCertificado = "MostrarCertificado";
        public const string EscolherCertificado = "EscolherCertificado";
        public const string AssinarPadesG = "AssinarPadesG";
        public const string AssinarPDFB64 = "AssinarPDFB64";
        public const string EscolherDiretorio = "EscolherDiretorio";
        public const string SalvarPKCSBACENDiretorio = "SalvarPKCSBACENDiretorio";
        public const string SalvarArquivoDiretorio = "SalvarArquivoDiretorio";
        public const string EscolherDocumentoGrandeAlgoritmo = "EscolherDocumentoGrandeAlgoritmo";
        public const string ConferirAutenticidade = "ConferirAutenticidade";
        public const string VerVersao = "VerVersao";
        public const string AssinarHashICP = "AssinarHashICP";
        public const string ListarCertificadosPessoais = "ListarCertificadosPessoais";
    }
}
