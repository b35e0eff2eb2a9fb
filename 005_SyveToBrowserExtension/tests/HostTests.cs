/*
 * Runs the host end to end through Hospedeiro, one host per test, and checks each JSON reply. The
 * reply fields checked are success, command, tabCode, pnde_response and listErrors. Files go under
 * subfolders of the run's shared temporary folder. The dialog test runs its own Xvfb display and
 * drives the dialogs with xdotool. One test checks a signed PDF with pdfsig, so these tools must
 * be installed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;
using Newtonsoft.Json.Linq;
using Xunit;
using static SyveToBrowserExtension.Tests.Hospedeiro;

namespace SyveToBrowserExtension.Tests
{
    /// <summary>One class, so the tests run one at a time (the dialogs share the X display).</summary>
    public class HostTests
    {
        /// <summary>
        /// This method hides the Pasta field brought in by `using static`, so the body names
        /// Hospedeiro.Pasta explicitly. The subfolder is created if it is missing.
        /// </summary>
        static string Pasta(string nome)
        {
            string p = Path.Combine(Hospedeiro.Pasta, nome);
            Directory.CreateDirectory(p);
            return p;
        }

        static void Sucesso(JObject r, string comando)
        {
            Assert.True((bool)r["success"], r.ToString());
            Assert.Equal(comando, (string)r["command"]);
            // 7 is the tabId that Comando always sends, echoed back by the host.
            Assert.Equal(7, (int)r["tabCode"]);
        }

        /// <summary>
        /// Only the first listed error is checked. With the default detalhe "", Contains always
        /// passes, so just the code is compared.
        /// </summary>
        static void Erro(JObject r, long codigo, string detalhe = "")
        {
            Assert.False((bool)r["success"]);
            Assert.Equal(codigo, (long)r["listErrors"][0]["code"]);
            Assert.Contains(detalhe, (string)r["listErrors"][0]["detail"]);
        }

        static void Xdotool(string display, string argumentos)
        {
            var info = new ProcessStartInfo("xdotool", argumentos) { UseShellExecute = false };
            info.EnvironmentVariables["DISPLAY"] = display;
            using (Process p = Process.Start(info))
                Assert.True(p.WaitForExit(30000) && p.ExitCode == 0, "xdotool " + argumentos);
        }

        [Fact]
        public void VerVersao_answers_DeskSignerNET_version()
        {
            // Single also asserts that exactly one reply came back.
            JObject r = Conversar(Comando("VerVersao")).Single();
            Sucesso(r, "VerVersao");
            string dll = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DeskSignerNET.dll");
            Assert.Equal(AssemblyName.GetAssemblyName(dll).Version.ToString(), (string)r["pnde_response"]);
        }

        [Fact]
        public void Licensed_commands_answer_the_licence_refusal_inside_the_reply()
        {
            // No licence is configured for the host, yet each reply reports success and carries
            // the refusal code inside pnde_response. The third message has a signature and a hash
            // but no text.
            List<JObject> r = Conversar(Comando("ListarCertificadosPessoais"),
                Comando("AssinarICP", new { TextoDocumento = "texto a assinar", Declaracao_Intencao = "concordo", IDcertificado = IdCertificado }),
                Comando("AssinarICP", new { Ass_Assinatura = Convert.ToBase64String(new byte[] { 0x30, 0x80 }), Docto_Hash = Convert.ToBase64String(new byte[32]), IDcertificado = IdCertificado }));
            Sucesso(r[0], "ListarCertificadosPessoais");
            Sucesso(r[1], "AssinarICP");
            Sucesso(r[2], "AssinarICP");
            foreach (JObject x in r)
                Assert.Contains("CodErroAplicacao=\"9999\"", (string)x["pnde_response"]);
        }

        [Fact]
        public void AssinarICP_refuses_a_different_hash_and_a_clock_out_of_tolerance()
        {
            // The first hash is 32 zero bytes, which cannot match the SHA-256 of "texto". The
            // second time is 30 minutes back, written without a zone so it is read as local,
            // against a tolerance of 5. Both come back as code -1 with the thrown message.
            List<JObject> r = Conversar(
                Comando("AssinarICP", new { TextoDocumento = "texto", Docto_Hash = Convert.ToBase64String(new byte[32]) }),
                Comando("AssinarICP", new { TextoDocumento = "texto", DataHoraServer = DateTime.Now.AddMinutes(-30).ToString("s"), Tolerancia = 5 }));
            Erro(r[0], -1, "Hash do pacote assinado diferente do calculado.");
            Erro(r[1], -1, "Relogio local fora da tolerancia");
        }

        [Fact]
        public void AssinarPDFB64_large_PDF_comes_back_in_parts_that_join_into_a_signed_PDF()
        {
            var conteudo = new StringBuilder();
            while (conteudo.Length < 1100000) conteudo.Append("0 0 m 100 100 l S\n");
            // Four objects: the catalog, the page tree, one page and its content stream. /Length
            // is the character count, which equals the byte count because everything is ASCII.
            string[] objetos = { "<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 200 200] /Contents 4 0 R >>",
                "<< /Length " + conteudo.Length + " >>\nstream\n" + conteudo + "endstream" };
            var pdf = new StringBuilder("%PDF-1.4\n");
            var posicoes = new List<int>();
            for (int i = 0; i < objetos.Length; i++)
            {
                // Each object's start offset is recorded for the xref table; character positions
                // are byte positions here.
                posicoes.Add(pdf.Length);
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objetos[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            // "0 5" covers the free entry 0 plus the four objects. Each entry, like "0000000000
            // 65535 f \n", is exactly 20 bytes, as the format requires.
            pdf.Append("xref\n0 5\n0000000000 65535 f \n");
            foreach (int p in posicoes) pdf.Append(p.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size 5 /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");

            List<JObject> partes = Conversar(Comando("AssinarPDFB64", new { ArquivoPDFEntradaB64 = Convert.ToBase64String(Encoding.ASCII.GetBytes(pdf.ToString())), Descricao = "teste", IDcertificado = IdCertificado }));

            Assert.Equal(2, partes.Count);
            for (int i = 0; i < partes.Count; i++)
                Assert.Contains("<COMMAND>AssinarPDFB64</COMMAND><SEQ>" + (i + 1) + "</SEQ><TOT>2</TOT>", (string)partes[i]["command"]);
            // The parts' pnde_response strings, joined in order, rebuild the full JSON of one
            // ordinary reply.
            JObject resposta = JObject.Parse(string.Concat(partes.Select(p => (string)p["pnde_response"])));
            Sucesso(resposta, "AssinarPDFB64");
            var xml = new XmlDocument();
            xml.LoadXml((string)resposta["pnde_response"]);
            string assinado = Path.Combine(Pasta("pdf"), "assinado.pdf");
            File.WriteAllBytes(assinado, Convert.FromBase64String(xml.SelectSingleNode("//ArquivoPDFSaidaB64").InnerText));
            // pdfsig prints "Signature is Valid" only when the signature verifies against the
            // signed bytes.
            var info = new ProcessStartInfo("pdfsig", "\"" + assinado + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            using (Process p = Process.Start(info))
                Assert.Contains("Signature is Valid", p.StandardOutput.ReadToEnd());
        }

        [Fact]
        public void SalvarArquivoDiretorio_writes_replaces_only_with_SIM_then_checks_refuse_without_licence()
        {
            string pasta = Pasta("salvar"), doc = Path.Combine(pasta, "documento.txt"), selo = Path.Combine(pasta, "documento.p7s");
            List<JObject> r = Conversar(
                Comando("SalvarArquivoDiretorio", new { Caminho = doc, Conteudo = Convert.ToBase64String(Encoding.UTF8.GetBytes("primeiro")) }),
                Comando("SalvarArquivoDiretorio", new { Caminho = doc, Conteudo = Convert.ToBase64String(Encoding.UTF8.GetBytes("segundo")) }),
                Comando("SalvarArquivoDiretorio", new { Caminho = selo, Conteudo = Convert.ToBase64String(new byte[] { 0x30, 0x80 }), SubstituirTodos = "SIM" }),
                Comando("ConferirPKCS7", new { CaminhoPKCS7 = selo }),
                Comando("ConferirAutenticidade", new { CaminhoDOCoriginal = doc, CaminhoESELO = selo }));
            // The first write returns the path. The second, without "SIM", returns "" and leaves
            // the file holding "primeiro". The third replaces the seal because of "SIM".
            Assert.Equal(doc, (string)r[0]["pnde_response"]);
            Assert.Equal("", (string)r[1]["pnde_response"]);
            Assert.Equal(selo, (string)r[2]["pnde_response"]);
            Assert.Equal("primeiro", File.ReadAllText(doc));
            // Unlike the signing commands, the checks report the missing licence as a failed reply
            // with code -1.
            Erro(r[3], -1, "Licença inválida.");
            Erro(r[4], -1, "Licença inválida.");
        }

        [Fact]
        public void EscolherDocumentoGrandeAlgoritmo_on_a_given_file_equals_a_direct_hash()
        {
            string arquivo = Path.Combine(Pasta("hash"), "grande.bin");
            // A fixed seed makes the data repeatable. 100000 bytes read with a 4096 buffer leave a
            // final partial read of 1696 bytes.
            byte[] dados = new byte[100000];
            new Random(5).NextBytes(dados);
            File.WriteAllBytes(arquivo, dados);
            // The path names an existing file, so the host hashes it with no dialog.
            JObject r = Conversar(Comando("EscolherDocumentoGrandeAlgoritmo", new { CaminhoDocumento = arquivo, Algoritmo = "SHA256", TamBufferLeitura = 4096 })).Single();
            Sucesso(r, "EscolherDocumentoGrandeAlgoritmo");
            Assert.Equal(Convert.ToBase64String(SHA256.Create().ComputeHash(dados)), (string)r["pnde_response"]);
        }

        [Fact]
        public void EscolherArquivo_and_EscolherDiretorio_answer_the_dialog_choice()
        {
            string casa = Pasta("casa"), arquivo = Path.Combine(casa, "escolhido.txt");
            File.WriteAllText(arquivo, "x");
            // A display of its own: no other test's window can take the keys.
            using (Process xvfb = Process.Start(new ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1280x1024x24") { UseShellExecute = false, RedirectStandardOutput = true }))
            try
            {
                string d = ":" + xvfb.StandardOutput.ReadLine();
                using (var h = new Hospedeiro(casa, d))
                {
                    h.Enviar(Comando("EscolherArquivo"));
                    // --sync waits until a window titled exactly "Open" exists. The pause then
                    // gives the dialog time to take keystrokes.
                    Xdotool(d, "search --sync --name ^Open$");
                    Thread.Sleep(1000);
                    Xdotool(d, "type --delay 20 " + arquivo);
                    Xdotool(d, "key Return");
                    JObject r = h.Ler();
                    Sucesso(r, "EscolherArquivo");
                    Assert.Equal(arquivo, (string)r["pnde_response"]);

                    h.Enviar(Comando("EscolherDiretorio"));
                    Xdotool(d, "search --sync --name \"Browse For Folder\"");
                    Thread.Sleep(1000);
                    // The key sequence is expected to choose the HOME folder casa, so it depends
                    // on how this dialog is laid out under that HOME.
                    Xdotool(d, "key Tab Down Down Return");
                    r = h.Ler();
                    Sucesso(r, "EscolherDiretorio");
                    Assert.Equal(casa, (string)r["pnde_response"]);
                    // After both answers nothing remains, and Encerrar also requires the host to
                    // exit with 0.
                    Assert.Empty(h.Encerrar());
                }
            }
            finally
            {
                // Runs even when an assertion fails, so no Xvfb is left behind.
                xvfb.Kill();
            }
        }

        [Fact]
        public void Unknown_command_and_non_JSON_answer_INVALID_COMMAND()
        {
            // The second message is a raw string, which Enviar sends unserialized. Both replies
            // must carry code 1.
            List<JObject> r = Conversar(Comando("AssinarPadesG"), "isto nao e JSON");
            Assert.Equal(2, r.Count);
            Erro(r[0], 1);
            Erro(r[1], 1);
        }

        [Fact]
        public void Missing_parameters_answer_PARAMETERS_ERROR()
        {
            // With no parameters, the reply still names the command and carries code 2.
            JObject r = Conversar(Comando("AssinarString")).Single();
            Assert.Equal("AssinarString", (string)r["command"]);
            Erro(r, 2);
        }

        [Fact]
        public void End_of_input_ends_the_program()
        {
            // With no messages, the input closes at once; the host must send nothing and exit with
            // 0.
            Assert.Empty(Conversar());
        }
    }
}
