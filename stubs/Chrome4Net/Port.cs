// Stands for Chrome4Net.NativeMessaging (the browser's native-messaging channel): a message is a
// 4-byte little-endian length followed by that many bytes of UTF-8 JSON, read from stdin and
// written to stdout.
using System;
using System.IO;
using System.Text;

namespace Chrome4Net.NativeMessaging
{
    public class EndOfInputStreamException : Exception
    {
        public EndOfInputStreamException() : base("end of input stream") { }
    }

    public class Port
    {
        private readonly Stream entrada = Console.OpenStandardInput();
        private readonly Stream saida = Console.OpenStandardOutput();

        public string Read()
        {
            byte[] tamanho = LerBytes(4);
            return Encoding.UTF8.GetString(LerBytes(BitConverter.ToInt32(tamanho, 0)));
        }

        public void Write(string message)
        {
            byte[] dados = Encoding.UTF8.GetBytes(message);
            saida.Write(BitConverter.GetBytes(dados.Length), 0, 4);
            saida.Write(dados, 0, dados.Length);
            saida.Flush();
        }

        private byte[] LerBytes(int n)
        {
            byte[] buf = new byte[n];
            for (int lidos = 0, r; lidos < n; lidos += r)
                if ((r = entrada.Read(buf, lidos, n - lidos)) <= 0) throw new EndOfInputStreamException();
            return buf;
        }
    }
}
