// Stand-in for a timestamp authority (RFC 3161), which can't be had here. It listens on 127.0.0.1 and
// answers timestamp requests over HTTP (application/timestamp-query, answered with a TimeStampResp),
// the multipart form DeskSignerNET's QSTSPClient posts (the Base64 hash in the named field, answered
// with the bare token) and RFC 3161's TCP transport. Tokens are signed with a key and certificate made
// at start; serials count up from 1, the time is the clock's, hash and nonce are the request's.
// Usage: TSA.exe HTTPPORT TCPPORT [HASHFIELD]
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.Utilities.Collections;
using Org.BouncyCastle.X509;

static class Program
{
    static TimeStampTokenGenerator tokens;
    static TimeStampResponseGenerator responses;
    static long serial;
    static string hashField;

    static void Main(string[] args)
    {
        if (args.Length < 2) { Console.Error.WriteLine("usage: TSA.exe HTTPPORT TCPPORT [HASHFIELD]"); Environment.Exit(2); }
        hashField = args.Length > 2 ? args[2] : "hash";
        MakeAuthority();
        var tcp = new TcpListener(IPAddress.Loopback, int.Parse(args[1]));
        tcp.Start();
        new Thread(() => { while (true) { var c = tcp.AcceptTcpClient(); ThreadPool.QueueUserWorkItem(_ => ServeTcp(c)); } }) { IsBackground = true }.Start();
        var http = new HttpListener();
        http.Prefixes.Add("http://127.0.0.1:" + args[0] + "/");
        http.Start();
        Console.WriteLine("TSA ready: http://127.0.0.1:{0}/ (hash field \"{1}\"), tcp 127.0.0.1:{2}", args[0], hashField, args[1]);
        while (true) { var ctx = http.GetContext(); ThreadPool.QueueUserWorkItem(_ => ServeHttp(ctx)); }
    }

    // A self-signed RSA certificate whose only, critical, extended key usage is timestamping (RFC 3161 2.3).
    static void MakeAuthority()
    {
        var kpg = new RsaKeyPairGenerator();
        kpg.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
        AsymmetricCipherKeyPair keys = kpg.GenerateKeyPair();
        var name = new X509Name("CN=TSA stand-in, O=Security tests");
        var gen = new X509V3CertificateGenerator();
        gen.SetSerialNumber(BigInteger.ValueOf(DateTime.UtcNow.Ticks));
        gen.SetIssuerDN(name);
        gen.SetSubjectDN(name);
        gen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
        gen.SetNotAfter(DateTime.UtcNow.AddYears(1));
        gen.SetPublicKey(keys.Public);
        gen.AddExtension(X509Extensions.ExtendedKeyUsage, true, new ExtendedKeyUsage(KeyPurposeID.id_kp_timeStamping));
        X509Certificate cert = gen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", keys.Private));
        tokens = new TimeStampTokenGenerator(keys.Private, cert, TspAlgorithms.Sha256, "2.5.29.32.0");
        tokens.SetCertificates(CollectionUtilities.CreateStore(new[] { cert }));
        responses = new TimeStampResponseGenerator(tokens, new[] { TspAlgorithms.Sha1, TspAlgorithms.Sha256, TspAlgorithms.Sha384, TspAlgorithms.Sha512 });
    }

    static byte[] Respond(byte[] request)
    {
        lock (tokens)
            return responses.Generate(new TimeStampRequest(request), BigInteger.ValueOf(++serial), DateTime.UtcNow).GetEncoded();
    }

    static void ServeHttp(HttpListenerContext ctx)
    {
        try
        {
            byte[] body;
            using (var ms = new MemoryStream()) { ctx.Request.InputStream.CopyTo(ms); body = ms.ToArray(); }
            byte[] answer;
            if ((ctx.Request.ContentType ?? "").StartsWith("multipart/form-data"))
            {
                ctx.Response.ContentType = "application/timestamp-token";
                answer = Token(Encoding.ASCII.GetString(body));
            }
            else
            {
                ctx.Response.ContentType = "application/timestamp-reply";
                answer = Respond(body);
            }
            ctx.Response.OutputStream.Write(answer, 0, answer.Length);
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex.Message);
            ctx.Response.StatusCode = 400;
        }
        ctx.Response.Close();
    }

    // The form field named on the command line holds the Base64 hash; its length gives the algorithm.
    static byte[] Token(string form)
    {
        Match m = Regex.Match(form, "name=\"" + Regex.Escape(hashField) + "\"\r\n\r\n([^\r\n]*)");
        if (!m.Success) throw new InvalidDataException("no field " + hashField);
        byte[] hash = Convert.FromBase64String(m.Groups[1].Value.Trim());
        string alg = hash.Length == 20 ? TspAlgorithms.Sha1 : hash.Length == 48 ? TspAlgorithms.Sha384 : hash.Length == 64 ? TspAlgorithms.Sha512 : TspAlgorithms.Sha256;
        var req = new TimeStampRequestGenerator();
        req.SetCertReq(true);
        lock (tokens)
            return tokens.Generate(req.Generate(alg, hash), BigInteger.ValueOf(++serial), DateTime.UtcNow).GetEncoded();
    }

    // RFC 3161 3.3: 4-byte big-endian length of what follows, a flag byte (0 = request,
    // 5 = final response), then the DER message.
    static void ServeTcp(TcpClient client)
    {
        using (client)
        using (NetworkStream s = client.GetStream())
        {
            try
            {
                byte[] head = ReadExactly(s, 5);
                int length = (head[0] << 24) | (head[1] << 16) | (head[2] << 8) | head[3];
                byte[] answer = Respond(ReadExactly(s, length - 1));
                byte[] frame = new byte[answer.Length + 5];
                int n = answer.Length + 1;
                frame[0] = (byte)(n >> 24); frame[1] = (byte)(n >> 16); frame[2] = (byte)(n >> 8); frame[3] = (byte)n; frame[4] = 5;
                Buffer.BlockCopy(answer, 0, frame, 5, answer.Length);
                s.Write(frame, 0, frame.Length);
            }
            catch (Exception ex) { Console.Error.WriteLine(ex.Message); }
        }
    }

    static byte[] ReadExactly(Stream s, int count)
    {
        var buf = new byte[count];
        for (int read = 0, n; read < count; read += n)
            if ((n = s.Read(buf, read, count - read)) <= 0) throw new EndOfStreamException();
        return buf;
    }
}
