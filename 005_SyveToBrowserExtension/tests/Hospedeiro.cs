/*
 * Starts the built host as a child process and exchanges framed messages with it: a 4-byte length,
 * then UTF-8 JSON. The first use of the type creates a temporary folder and a test certificate
 * under it. Each host is pointed at that certificate store through DESKSIGNER_CERTSTORE. A test
 * sends with Enviar, reads with Ler, and calls Encerrar to close the input and collect the
 * remaining answers. Conversar does the whole exchange in one call.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities.Encoders;
using Org.BouncyCastle.X509;

namespace SyveToBrowserExtension.Tests
{
    /// <summary>The built host run as the browser runs it: `mono SyveToBrowserExtension.exe`, framed JSON both ways.</summary>
    sealed class Hospedeiro : IDisposable
    {
        /// <summary>
        /// The "N" format gives 32 hex digits with no dashes, so each test run gets its own folder
        /// name.
        /// </summary>
        public static readonly string Pasta = Path.Combine(Path.GetTempPath(), "syveto-testes-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Static initializers run in textual order. Pasta must stay above this line, because
        /// CriarCertificado builds its path from Pasta.
        /// </summary>
        public static readonly string IdCertificado = CriarCertificado();
        readonly Process processo;

        public Hospedeiro(string home = null, string display = null)
        {
            // The executable path is quoted so a base directory containing spaces still arrives as
            // one argument.
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyveToBrowserExtension.exe") + "\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
            };
            info.EnvironmentVariables["DESKSIGNER_CERTSTORE"] = Path.Combine(Pasta, "certstore");
            // A null home or display leaves the variable the test process already has.
            if (home != null) info.EnvironmentVariables["HOME"] = home;
            if (display != null) info.EnvironmentVariables["DISPLAY"] = display;
            processo = Process.Start(info);
        }

        public static object Comando(string comando, object parametros = null)
        {
            // tabId is always 7, which is why the tests expect tabCode 7 back.
            return new { inputCommand = comando, tabId = 7, inputCommandParameter = parametros };
        }

        public void Enviar(object mensagem)
        {
            // A string is sent exactly as given, which lets a test send text that is not JSON.
            // Anything else is serialized to JSON.
            byte[] dados = Encoding.UTF8.GetBytes(mensagem as string ?? JsonConvert.SerializeObject(mensagem));
            Stream s = processo.StandardInput.BaseStream;
            // The length uses BitConverter and so the machine's byte order, matching the host's
            // reading side, which decodes it the same way.
            s.Write(BitConverter.GetBytes(dados.Length), 0, 4);
            s.Write(dados, 0, dados.Length);
            s.Flush();
        }

        /// <summary>The next answer, or null when the host has closed its output.</summary>
        public JObject Ler()
        {
            byte[] tamanho = LerBytes(4);
            // End of output before a length gives null. If the body is cut short, the null from
            // LerBytes reaches GetString, which throws.
            return tamanho == null ? null : JObject.Parse(Encoding.UTF8.GetString(LerBytes(BitConverter.ToInt32(tamanho, 0))));
        }

        byte[] LerBytes(int n)
        {
            byte[] buf = new byte[n];
            // Read may return fewer bytes than asked, so it loops until n are gathered. A return
            // of 0 means end of stream, and any partial data is dropped.
            for (int lidos = 0, r; lidos < n; lidos += r)
                if ((r = processo.StandardOutput.BaseStream.Read(buf, lidos, n - lidos)) <= 0) return null;
            return buf;
        }

        /// <summary>Closes the input and reads every answer left; the host must then have ended with 0.</summary>
        public List<JObject> Encerrar()
        {
            // Closing the input is what tells the host its input has ended, so it can finish and
            // exit.
            processo.StandardInput.Close();
            var respostas = new List<JObject>();
            for (JObject r; (r = Ler()) != null; ) respostas.Add(r);
            // Waits up to 20 seconds; a timeout or any nonzero exit code fails the test.
            if (!processo.WaitForExit(20000) || processo.ExitCode != 0) throw new Exception("host did not end cleanly");
            return respostas;
        }

        /// <summary>Sends the messages, ends the input and returns the answers.</summary>
        public static List<JObject> Conversar(params object[] mensagens)
        {
            using (var h = new Hospedeiro())
            {
                foreach (object m in mensagens) h.Enviar(m);
                return h.Encerrar();
            }
        }

        public void Dispose()
        {
            // Runs after Conversar returns or throws, so a host stuck after a failed assertion
            // does not outlive the test.
            if (!processo.HasExited) processo.Kill();
        }

        /// <summary>A self-signed certificate with its key, in the store stand-in's "MY" folder.</summary>
        static string CriarCertificado()
        {
            var gerador = new RsaKeyPairGenerator();
            gerador.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
            AsymmetricCipherKeyPair chave = gerador.GenerateKeyPair();
            var nome = new X509Name("CN=Assinante SyveTo,O=Teste,C=BR");
            var g = new X509V3CertificateGenerator();
            // The current tick count serves as a serial number that differs between runs.
            g.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks));
            g.SetIssuerDN(nome);
            g.SetSubjectDN(nome);
            g.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            g.SetNotAfter(DateTime.UtcNow.AddDays(30));
            g.SetPublicKey(chave.Public);
            g.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.DigitalSignature | KeyUsage.NonRepudiation));
            X509Certificate cert = g.Generate(new Asn1SignatureFactory("SHA256WITHRSA", chave.Private));
            // The ID is the SHA-1 of the DER certificate as 40 upper-case hex digits. It serves as
            // the key alias, the file name and what the tests send as IDcertificado.
            string id = Hex.ToHexString(DigestUtilities.CalculateDigest("SHA1", cert.GetEncoded())).ToUpperInvariant();
            Pkcs12Store pfx = new Pkcs12StoreBuilder().Build();
            pfx.SetKeyEntry(id, new AsymmetricKeyEntry(chave.Private), new[] { new X509CertificateEntry(cert) });
            string my = Path.Combine(Pasta, "certstore", "MY");
            Directory.CreateDirectory(my);
            // Saved with an empty password, so the store can open it without one.
            using (FileStream f = File.Create(Path.Combine(my, id + ".pfx"))) pfx.Save(f, new char[0], new SecureRandom());
            return id;
        }
    }
}
