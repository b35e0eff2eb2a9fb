// The maker's client facade (QSDEClienteLib), written here over DeskSignerNET's classes: each job is
// the same-named job of DeskSignerNET where there is one.
using System;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using DeskSignerNET;

namespace QSDEClienteLibLib
{
    public class clsExecuta
    {
        /// <summary>
        /// Read once when the type is first used and then passed as Autorizacao to every
        /// DeskSignerNET object the methods create. It is null when the appSettings key
        /// "Autorizacao" is absent.
        /// </summary>
        private static readonly string licenca = ConfigurationManager.AppSettings["Autorizacao"];

        // The XMLParametros handed to DeskSignerNET: DETACHED, the SHA-256 hash OID, then the extra tags.
        private static string Parametros(string detached, string extra)
        {
            // The extra text is spliced in unescaped, so it must already be well-formed XML. For
            // example, Parametros("NAO", "") gives the prolog followed by SYVETOER holding
            // DETACHED "NAO" and the HASH_OID element only.
            return "<?xml version=\"1.0\" encoding=\"ISO-8859-1\"?><SYVETOER><DETACHED>" + detached + "</DETACHED><HASH_OID>2.16.840.1.101.3.4.2.1</HASH_OID>" + extra + "</SYVETOER>";
        }

        // CAdES "SIM": the ICP-Brasil basic-reference signing policy (AD-RB).
        private static string Politica(string cades)
        {
            // Any value other than exactly "SIM" gives "", including null and "sim", so no policy
            // element is added.
            return cades == "SIM" ? "<SignaturePolicyIdentifier Incluir=\"SIM\" Assinar=\"SIM\"><OID>2.16.76.1.7.1.1.2.3</OID></SignaturePolicyIdentifier>" : "";
        }

        public string VerVersao()
        {
            // Reports the version of the assembly that defines clsAssinatura, which the tests
            // compare with DeskSignerNET.dll.
            return typeof(clsAssinatura).Assembly.GetName().Version.ToString();
        }

        public string ListarCertificadosPessoais()
        {
            // A fresh object is built per call, so no state carries over between calls.
            return new clsCertificado { Autorizacao = licenca }.ListarCertificadosPessoais();
        }

        public string EscolherCertificado()
        {
            return new clsCertificado { Autorizacao = licenca }.EscolherCertificadoPessoais(Parametros("NAO", ""));
        }

        public string MostrarCertificado(string id)
        {
            return new clsCertificado { Autorizacao = licenca }.VisualizarCertificado(id);
        }

        public string AssinarString(string conteudo, string id)
        {
            return new clsAssinatura { Autorizacao = licenca }.AssinarString(conteudo, id, Parametros("NAO", ""));
        }

        public string AssinarStringLogin(string conteudo)
        {
            return new clsAssinatura { Autorizacao = licenca }.AssinarStringLogin(conteudo, "", Parametros("NAO", ""));
        }

        public string AssinarPDFB64(string pdfB64, string descricao, string id)
        {
            return new clsAssinaturaPDF { Autorizacao = licenca }.AssinarPDFB64(pdfB64, descricao, id, Parametros("NAO", ""));
        }

        public string AssinarHashICP(string hash, string declaracao, string id, string cades)
        {
            // The only call that sends DETACHED "SIM". For any other cades value, Politica adds
            // nothing and only the hash OID is sent.
            return new clsAssinaturaHash { Autorizacao = licenca }.Assinar(hash, declaracao, id, Parametros("SIM", Politica(cades)));
        }

        public string AssinarICP(string texto, string hash, string dataHoraServidor, string gravar, int tolerancia, string assinatura, string caminho, string declaracao, string id, string cades)
        {
            // A non-empty caminho wins. In that case texto is ignored for both the hash check and
            // the signing input.
            bool temCaminho = !string.IsNullOrEmpty(caminho);
            byte[] documento = temCaminho ? File.ReadAllBytes(caminho) : texto == null ? null : Encoding.UTF8.GetBytes(texto);
            // The check runs only when there is a document and a hash. It compares Base64 strings
            // exactly, so a hex or differently padded hash fails. For example, 32 zero bytes in
            // Base64 never equals the SHA-256 of "texto".
            if (documento != null && !string.IsNullOrEmpty(hash) && hash != Convert.ToBase64String(SHA256.Create().ComputeHash(documento)))
                throw new Exception("Hash do pacote assinado diferente do calculado.");
            // The server time is parsed with the invariant culture and compared with local time.
            // An ISO string with no zone counts as local, and a parse failure throws. Example: a
            // time 30 minutes back with tolerancia 5 gives 30 > 5 and throws.
            if (!string.IsNullOrEmpty(dataHoraServidor) && Math.Abs((DateTime.Now - DateTime.Parse(dataHoraServidor, CultureInfo.InvariantCulture)).TotalMinutes) > tolerancia)
                throw new Exception("Relogio local fora da tolerancia: " + dataHoraServidor);
            // The output path goes inside an XML element, so it is escaped. "a&b.pdf" becomes
            // "a&amp;b.pdf.p7s". Without a path, gravar "SIM" adds no element.
            string parametros = Parametros("NAO", Politica(cades) + (gravar == "SIM" && temCaminho ? "<ARQUIVO_SAIDA>" + SecurityElement.Escape(caminho) + ".p7s</ARQUIVO_SAIDA>" : ""));
            // Co-signing uses the existing signature instead of the document. The hash and clock
            // checks above have still run first.
            if (!string.IsNullOrEmpty(assinatura))
                return new clsCOAssinatura { Autorizacao = licenca }.CoAssinar(assinatura, declaracao, id, parametros);
            // A file is passed by its path; text is passed as Base64 of its UTF-8 bytes. With
            // neither texto nor caminho, documento is null and Convert.ToBase64String throws
            // ArgumentNullException.
            return new clsAssinatura { Autorizacao = licenca }.Assinar(temCaminho ? caminho : Convert.ToBase64String(documento), declaracao, id, parametros);
        }

        public string ConferirPKCS7(string caminho)
        {
            return new clsVerifica { Autorizacao = licenca }.Verificar(caminho, Parametros("NAO", ""));
        }

        public string ConferirAutenticidade(string original, string eSelo)
        {
            // Only the seal file is read and sent as Base64. The original goes to the verifier as
            // the string it was given.
            return new clsVerifica { Autorizacao = licenca }.VerificarAssinaturaDocumento(Convert.ToBase64String(File.ReadAllBytes(eSelo)), original);
        }

        public string SalvarPKCSBACENDiretorio(string caminho, string pacote, string substituirTodos)
        {
            // An existing file is left untouched unless substituirTodos is exactly "SIM", and ""
            // means nothing was verified or saved.
            if (File.Exists(caminho) && substituirTodos != "SIM") return "";
            string verificacao = new clsVerifica { Autorizacao = licenca }.Verificar(pacote, Parametros("NAO", ""));
            XmlDocument xml = new XmlDocument();
            xml.LoadXml(verificacao);
            // An ERRO element anywhere in the verification result stops the save, and that result
            // is returned as the answer. A non-XML result makes LoadXml throw first.
            if (xml.SelectSingleNode("//ERRO") != null) return verificacao;
            return new clsPKCS7 { Autorizacao = licenca }.SalvarPKCS(caminho, pacote);
        }

        public string SalvarArquivoDiretorio(string caminho, string conteudoB64, string substituirTodos)
        {
            if (File.Exists(caminho) && substituirTodos != "SIM") return "";
            // Invalid Base64 throws FormatException before any file is written. With "SIM", an
            // existing file is overwritten.
            File.WriteAllBytes(caminho, Convert.FromBase64String(conteudoB64));
            return caminho;
        }

        public string EscolherArquivo()
        {
            // "" is never an existing file, so a dialog always opens.
            return EscolherDocumento("");
        }

        public string EscolherDiretorio()
        {
            using (FolderBrowserDialog dialogo = new FolderBrowserDialog())
                return dialogo.ShowDialog() == DialogResult.OK ? dialogo.SelectedPath : "";
        }

        public string EscolherDocumento(string caminho)
        {
            // A path to an existing file is returned without any dialog. Otherwise the same string
            // is used only as the starting folder.
            if (File.Exists(caminho)) return caminho;
            using (OpenFileDialog dialogo = new OpenFileDialog { InitialDirectory = caminho })
                return dialogo.ShowDialog() == DialogResult.OK ? dialogo.FileName : "";
        }

        public string EscolherDocumentoGrandeAlgoritmo(string caminho, string algoritmo, int tamBuffer)
        {
            string escolhido = EscolherDocumento(caminho);
            // Returns on cancel before the argument checks. A bad tamBuffer or algorithm name then
            // goes unreported.
            if (escolhido == "") return "";
            if (tamBuffer <= 0) throw new ArgumentOutOfRangeException("tamBuffer");
            // HashAlgorithm.Create returns null for an unknown name, which is turned into
            // ArgumentException. Names such as "SHA256" work.
            using (HashAlgorithm hash = HashAlgorithm.Create(algoritmo) ?? throw new ArgumentException("algoritmo"))
            using (FileStream arquivo = File.OpenRead(escolhido))
            {
                byte[] bloco = new byte[tamBuffer];
                // Reads in chunks and hashes only the bytes actually read. For 100000 bytes with
                // tamBuffer 4096, that is 24 full blocks and a last one of 1696.
                for (int lidos; (lidos = arquivo.Read(bloco, 0, tamBuffer)) > 0; )
                    hash.TransformBlock(bloco, 0, lidos, null, 0);
                // The final zero-length call completes the digest; without it, hash.Hash cannot be
                // read. The result equals a one-shot hash of the whole file.
                hash.TransformFinalBlock(bloco, 0, 0);
                return Convert.ToBase64String(hash.Hash);
            }
        }
    }
}
