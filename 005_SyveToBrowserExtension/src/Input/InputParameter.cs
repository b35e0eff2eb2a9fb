/*
 * Data types that Newtonsoft.Json fills from each message the browser sends. InputCommand holds
 * the command name, the tab id that replies echo back, and a nested InputParameter. InputParameter
 * is one shared bag of fields, and each command reads only the ones it needs. Fields absent from
 * the JSON keep their defaults: null, 0 or false.
 */
namespace SyveTo.Browser.Extension.Input
{
    public class InputCommand
    {
        /// <summary>
        /// Matched against the InputTypeCommand constants by the switch in SyveToHostExtension.Run.
        /// A name that matches no case gets an INVALID_COMMAND reply.
        /// </summary>
        public string inputCommand { get; set; }

        public InputParameter inputCommandParameter { get; set; }

        public string source { get; set; }

        public string destination { get; set; }

        /// <summary>
        /// Copied into tabCode of every reply built for this command, including each part of a
        /// split reply.
        /// </summary>
        public int tabId { get; set; }
    }




    public class InputParameter
    {
        public string CaminhoDOCoriginal { get; set; }
        public string CaminhoESELO { get; set; }

        public string CaminhoDocumento { get; set; }

        public string Algoritmo { get; set; }
        public int TamBufferLeitura { get; set; }

        public string Caminho { get; set; }
        public string Conteudo { get; set; }
        public string SubstituirTodos { get; set; }

        public string CaminhoPKCS { get; set; }

        public string ConferirPKCS7 { get; set; }

        public string ArquivoPDFEntradaB64 { get; set; }
        public string Descricao { get; set; }

        public string IDcertificado { get; set; }

        public string Certificado { get; set; }

        public string CaminhoPKCS7 { get; set; }

        public string TextoDocumento { get; set; }

        public string Docto_Hash { get; set; }
        public string DataHoraServer { get; set; }
        public string Gravar_Docto { get; set; }
        public int Tolerancia { get; set; }
        public string Ass_Assinatura { get; set; }
        public string Declaracao_Intencao { get; set; }

        public string CAdES { get; set; }
        public int B64Size { get; set; }
        public string fileName { get; set; }
        public bool lastPart { get; set; }
    }
}
