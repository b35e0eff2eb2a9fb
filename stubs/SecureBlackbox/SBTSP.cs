// Stand-in for SecureBlackbox (not to be had): SBTSPClient, SBHTTPTSPClient and SBHTTPSClient (RFC 3161
// time-stamp requests over HTTP(S) and token parsing), real work done by BouncyCastle.Cryptography.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using SBCustomCertStorage;
using SBX509;

namespace SBTSPClient
{
    /// <summary>A parsed RFC 3161 TimeStampToken.</summary>
    public class TElClientTSPInfo
    {
        TimeStampToken token;
        byte[] requestNonce;

        public byte[] CMS { get; private set; }
        public byte[] HashedData { get; private set; }
        public byte[] SerialNumber { get; private set; }
        public DateTime Time { get; private set; }
        public int HashAlgorithm { get; private set; }
        public byte[] Nonce => requestNonce ?? ResponseNonce;
        public byte[] ResponseNonce { get; private set; }
        public TElMemoryCertStorage Certificates { get; } = new TElMemoryCertStorage();

        /// <summary>Reads a TimeStampToken or a whole TimeStampResp. 0 means success.</summary>
        public int ParseCMS(byte[] Data)
        {
            try
            {
                TimeStampToken t;
                try { t = new TimeStampToken(new CmsSignedData(Data)); }
                catch (Exception)
                {
                    var resp = new TimeStampResponse(Data);
                    t = resp.TimeStampToken;
                    if (t == null) return resp.Status == 0 ? 2 : resp.Status;
                }
                Load(t);
                return 0;
            }
            catch (Exception) { return 1; }
        }

        internal void Load(TimeStampToken t, byte[] nonce = null)
        {
            token = t; requestNonce = nonce;
            CMS = t.GetEncoded();
            var info = t.TimeStampInfo;
            HashedData = info.GetMessageImprintDigest();
            SerialNumber = info.SerialNumber.ToByteArrayUnsigned();
            Time = DateTime.SpecifyKind(info.GenTime.ToUniversalTime(), DateTimeKind.Utc);
            try { HashAlgorithm = SecureBlackbox.Alg.ByOid(info.MessageImprintAlgOid); } catch (SBUtils.ESecureBlackboxError) { HashAlgorithm = 0; }
            ResponseNonce = info.Nonce?.ToByteArrayUnsigned() ?? new byte[0];
            Certificates.Clear();
            foreach (var c in t.GetCertificates().EnumerateMatches(null))
            {
                // the TSA certificate goes first
                var e = TElX509Certificate.From(c);
                if (t.SignerID.Match(c)) Certificates.list.Insert(0, e); else Certificates.list.Add(e);
            }
        }

        internal bool VerifyToken()
        {
            try
            {
                var c = token.GetCertificates().EnumerateMatches(token.SignerID).FirstOrDefault();
                if (c == null) return false;
                token.Validate(c);
                return true;
            }
            catch (Exception) { return false; }
        }
    }

    /// <summary>An RFC 3161 client: request options, and Timestamp(hash) returning the token.</summary>
    public abstract class TElCustomTSPClient
    {
        public byte[] ReqPolicy { get; set; }
        public int HashAlgorithm { get; set; } = 28932;
        /// <summary>Asks the TSA to embed its certificate (on unless turned off: GerarCarimboTempo reads it back without setting this).</summary>
        public bool IncludeCertificates { get; set; } = true;
        public TElClientTSPInfo TSPInfo { get; private set; } = new TElClientTSPInfo();

        /// <summary>Gets a token for HashedData (already hashed with HashAlgorithm). ServerResult and FailureInfo 0 mean success.</summary>
        public abstract int Timestamp(byte[] HashedData, ref int ServerResult, ref int FailureInfo, ref byte[] ReplyCMS);

        internal void SetLastInfo(TElClientTSPInfo info) => TSPInfo = info;
    }
}

namespace SBHTTPTSPClient
{
    public class TElHTTPTSPClient : SBTSPClient.TElCustomTSPClient
    {
        public SBHTTPSClient.TElHTTPSClient HTTPClient { get; set; }
        public string URL { get; set; }

        public override int Timestamp(byte[] HashedData, ref int ServerResult, ref int FailureInfo, ref byte[] ReplyCMS)
        {
            var gen = new TimeStampRequestGenerator();
            gen.SetCertReq(IncludeCertificates);
            if (ReqPolicy != null && ReqPolicy.Length > 0) gen.SetReqPolicy(DerObjectIdentifier.FromContents(ReqPolicy));
            var nonce = new BigInteger(63, new SecureRandom());
            var req = gen.Generate(SecureBlackbox.Alg.Oid(HashAlgorithm), HashedData, nonce);
            byte[] body = (HTTPClient ?? new SBHTTPSClient.TElHTTPSClient()).Post(URL, "application/timestamp-query", req.GetEncoded());
            TimeStampResponse resp;
            try { resp = new TimeStampResponse(body); }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Invalid timestamp response: " + e.Message, e); }
            ServerResult = resp.Status;
            FailureInfo = resp.GetFailInfo()?.IntValue ?? 0;
            ReplyCMS = null;
            if (resp.TimeStampToken == null) return 0;
            try { resp.Validate(req); }
            catch (TspException e) { throw new SBUtils.ESecureBlackboxError("Timestamp response does not match the request: " + e.Message, e); }
            var info = new SBTSPClient.TElClientTSPInfo();
            info.Load(resp.TimeStampToken, nonce.ToByteArrayUnsigned());
            SetLastInfo(info);
            ReplyCMS = info.CMS;
            return 0;
        }
    }
}

namespace SBHTTPSClient
{
    public delegate void TSBCertificateValidateEvent(object Sender, TElX509Certificate X509Certificate, ref bool Validate, ref int Reason);

    /// <summary>HTTP/HTTPS transport; the server certificate is judged by OnCertificateValidate, ClientCertStorage gives TLS client certificates.</summary>
    public class TElHTTPSClient : IDisposable
    {
        public event TSBCertificateValidateEvent OnCertificateValidate;
        public TElCustomCertStorage ClientCertStorage { get; set; }

        internal byte[] Post(string url, string contentType, byte[] data)
        {
            try
            {
                var r = (HttpWebRequest)WebRequest.Create(url);
                r.Method = "POST";
                r.ContentType = contentType;
                r.ServerCertificateValidationCallback = (s, cert, chain, errors) =>
                {
                    var h = OnCertificateValidate;
                    if (h == null) return errors == System.Net.Security.SslPolicyErrors.None;
                    var c = new TElX509Certificate(); c.LoadFromBuffer(cert.GetRawCertData());
                    bool ok = false; int reason = 0;
                    h(this, c, ref ok, ref reason);
                    return ok;
                };
                if (ClientCertStorage != null)
                    foreach (var c in ClientCertStorage.list.Where(c => c.PrivateKeyExists))
                        r.ClientCertificates.Add(new X509Certificate2(c.SaveToPfx(), "", X509KeyStorageFlags.Exportable));
                using (var s = r.GetRequestStream()) s.Write(data, 0, data.Length);
                using (var resp = r.GetResponse())
                using (var rs = resp.GetResponseStream())
                {
                    var ms = new MemoryStream(); rs.CopyTo(ms); return ms.ToArray();
                }
            }
            catch (WebException e)
            {
                for (Exception x = e; x != null; x = x.InnerException) if (x is SocketException se) throw se;
                throw new SBUtils.ESecureBlackboxError("HTTP request to " + url + " failed: " + e.Message, e);
            }
        }

        public void Dispose() { }
    }
}
