// Stand-in for the older product's certificate viewer that DeskSignerNET's clsCryptUI creates late-bound
// by its ProgId. Its dialog can't be had here: VisualizarCertificado answers as if the certificate
// had been shown and the window closed, for any non-empty ID.
using System.Runtime.InteropServices;

namespace desksignercom
{
    [ProgId("desksignercom.clscertificado")]
    public class clscertificado
    {
        public string autorizacao { get; set; }

        public bool VisualizarCertificado(string ID)
        {
            return !string.IsNullOrEmpty(ID);
        }
    }
}
