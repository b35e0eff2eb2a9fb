// Stand-in for the PDFCreator printer program (a Windows printer program, not to be had here).
// It takes the place of the two COM classes QSPDFCreator creates by ProgId: documents sent to
// print wait in a queue while the printer is stopped; when printing is released the queue is
// written to AutosaveDirectory/AutosaveFilename as one small PDF, one page per document naming it
// (or one PDF per document when the queue was not combined), a second per document after release,
// as the program converts in its own process, and then eReady is raised. As on Windows,
// the default printer is the system's, one for every instance, and a file with no extension has
// no program to print it.
namespace PDFCreator.StandIn
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Runtime.InteropServices;
    using System.Text;
    using System.Threading;

    [ProgId("PDFCreator.clsPDFCreatorError")]
    public class PDFCreatorError : clsPDFCreatorError
    {
        public string Description { get; set; } = "";
    }

    public class PDFCreatorOptions : clsPDFCreatorOptions
    {
        public int UseAutosave { get; set; }
        public int UseAutosaveDirectory { get; set; }
        public string AutosaveDirectory { get; set; } = "";
        public int AutosaveFormat { get; set; }
        public int TIFFResolution { get; set; }
        public string AutosaveFilename { get; set; } = "";
    }

    [ProgId("PDFCreator.clsPDFCreator")]
    public class PDFCreatorPrinter : clsPDFCreator
    {
        private readonly List<string> fila = new List<string>();
        private bool combinada;
        private bool parada;

        public event __clsPDFCreator_eReadyEventHandler eReady;
        public event __clsPDFCreator_eErrorEventHandler eError;

        public clsPDFCreatorError cError { get; } = new PDFCreatorError();
        public clsPDFCreatorOptions cOptions { get; set; } = new PDFCreatorOptions();
        private static string impressoraPadrao = "";
        public string cDefaultPrinter { get => impressoraPadrao; set => impressoraPadrao = value; }
        public bool cProgramIsRunning { get; private set; }

        public bool cStart(string Params = "", bool ForceInitialize = false)
        {
            cProgramIsRunning = true;
            return true;
        }

        public bool cClose()
        {
            cProgramIsRunning = false;
            return true;
        }

        public void cClearCache()
        {
            fila.Clear();
            combinada = false;
        }

        public bool cIsPrintable(string filename) => File.Exists(filename) && Path.HasExtension(filename);

        public void cPrintFile(string filename)
        {
            fila.Add(filename);
            if (!parada) Imprimir();
        }

        public void cCombineAll() => combinada = true;

        public bool cPrinterStop
        {
            get => parada;
            set
            {
                parada = value;
                if (!parada && fila.Count > 0) Imprimir();
            }
        }

        private void Imprimir()
        {
            var documentos = new List<string>(fila);
            fila.Clear();
            var juntar = combinada;
            combinada = false;
            var saida = Path.Combine(cOptions.AutosaveDirectory, cOptions.AutosaveFilename);
            new Thread(() =>
            {
                Thread.Sleep(1000 * documentos.Count);
                try
                {
                    if (juntar)
                        File.WriteAllBytes(saida, EscreverPDF(documentos));
                    else
                        foreach (var documento in documentos)
                            File.WriteAllBytes(saida, EscreverPDF(new List<string> { documento }));
                }
                catch (Exception ex)
                {
                    cError.Description = ex.Message;
                    eError?.Invoke();
                    return;
                }
                eReady?.Invoke();
            }) { IsBackground = true }.Start();
        }

        // A PDF 1.4 file: catalog, page tree, one page per document with its name in Helvetica.
        private static byte[] EscreverPDF(List<string> documentos)
        {
            var objetos = new List<string> { "<< /Type /Catalog /Pages 2 0 R >>", null, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>" };
            var paginas = new StringBuilder();
            foreach (var documento in documentos)
            {
                var nome = Path.GetFileName(documento).Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)");
                var conteudo = "BT /F1 12 Tf 72 770 Td (" + nome + ") Tj ET";
                objetos.Add("<< /Length " + Encoding.GetEncoding(1252).GetByteCount(conteudo) + " >>\nstream\n" + conteudo + "\nendstream");
                objetos.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (objetos.Count) + " 0 R >>");
                paginas.Append(objetos.Count).Append(" 0 R ");
            }
            objetos[1] = "<< /Type /Pages /Kids [" + paginas + "] /Count " + documentos.Count + " >>";

            var pdf = new MemoryStream();
            var latin = Encoding.GetEncoding(1252);
            void Escrever(string texto) { var b = latin.GetBytes(texto); pdf.Write(b, 0, b.Length); }
            Escrever("%PDF-1.4\n");
            var posicoes = new List<long>();
            for (int i = 0; i < objetos.Count; i++)
            {
                posicoes.Add(pdf.Position);
                Escrever((i + 1) + " 0 obj\n" + objetos[i] + "\nendobj\n");
            }
            var xref = pdf.Position;
            Escrever("xref\n0 " + (objetos.Count + 1) + "\n0000000000 65535 f \n");
            foreach (var p in posicoes) Escrever(p.ToString("0000000000") + " 00000 n \n");
            Escrever("trailer\n<< /Size " + (objetos.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            return pdf.ToArray();
        }
    }
}
