// Stand-in for SecureBlackbox (not to be had): SBPDF, SBPDFSecurity and SBPAdES (invisible PDF
// signatures with a CMS made here, listing and verifying signatures), real work done by
// iTextSharp.LGPLv2.Core and BouncyCastle.Cryptography.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using iTextSharp.text.pdf;
using Microsoft.VisualBasic.CompilerServices;
using SBCMS;
using SBCustomCertStorage;
using SBPKICommon;
using SBX509;

namespace SBPDF
{
    [StandardModule]
    public static class __Global
    {
        /// <summary>Nothing to set up; kept for the callers.</summary>
        public static void Initialize() { }
    }

    public class TElPDFDocument : IDisposable
    {
        Stream stream;
        byte[] original;
        readonly List<TElPDFSignature> sigs = new List<TElPDFSignature>();

        public bool OwnActivatedSecurityHandlers { get; set; }
        public bool Encrypted { get; private set; }
        public bool Signed => sigs.Any(s => !s.pending);
        public int SignatureCount => sigs.Count;
        public IndexedList<TElPDFSignature> Signatures => new IndexedList<TElPDFSignature>(i => sigs[i], () => sigs.Count);

        public void Open(Stream Source)
        {
            stream = Source; sigs.Clear(); Encrypted = false;
            var ms = new MemoryStream(); Source.Position = 0; Source.CopyTo(ms); original = ms.ToArray();
            PdfReader reader;
            try { reader = new PdfReader(original); }
            catch (iTextSharp.text.pdf.BadPasswordException) { Encrypted = true; return; }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Invalid PDF: " + e.Message, e); }
            try
            {
                Encrypted = reader.IsEncrypted();
                if (Encrypted) return;
                var af = reader.AcroFields;
                foreach (string name in af.GetSignatureNames())
                    sigs.Add(TElPDFSignature.Read(af.GetSignatureDictionary(name), original));
            }
            finally { reader.Close(); }
        }

        public int AddSignature()
        {
            sigs.Add(new TElPDFSignature { pending = true });
            return sigs.Count - 1;
        }

        /// <summary>With Save, signs the added signatures and writes the signed PDF back into the opened stream.</summary>
        public void Close(bool Save)
        {
            try
            {
                if (!Save || stream == null) return;
                foreach (var s in sigs.Where(s => s.pending)) { original = s.SignInto(original); s.pending = false; }
                stream.Position = 0; stream.SetLength(0);
                stream.Write(original, 0, original.Length); stream.Flush();
            }
            finally { stream = null; }
        }

        public void Dispose() => stream = null;
    }

    public class TElPDFSignature
    {
        internal bool pending;

        public SBPDFSecurity.TElPDFPublicKeySecurityHandler Handler { get; set; }
        public DateTime SigningTime { get; set; }
        public string Reason { get; set; } = "";
        public bool Invisible { get; set; } = true;
        public string AuthorName { get; set; } = "";

        /// <summary>True when the signature's CMS (or timestamp token) matches the signed byte ranges.</summary>
        public bool Validate => Handler != null && Handler.Check();

        internal static TElPDFSignature Read(PdfDictionary d, byte[] pdf)
        {
            var sig = new TElPDFSignature();
            var m = d.GetAsString(PdfName.M);
            if (m != null) try { sig.SigningTime = PdfDate.Decode(m.ToString()).ToUniversalTime(); } catch (Exception) { }
            sig.Reason = d.GetAsString(PdfName.Reason)?.ToUnicodeString() ?? "";
            sig.AuthorName = d.GetAsString(PdfName.Name)?.ToUnicodeString() ?? "";
            string sub = d.GetAsName(PdfName.Subfilter)?.ToString() ?? "";
            var range = d.GetAsArray(PdfName.Byterange);
            var signedData = new MemoryStream();
            for (int i = 0; i + 1 < range.Size; i += 2)
                signedData.Write(pdf, range.GetAsNumber(i).IntValue, range.GetAsNumber(i + 1).IntValue);
            byte[] contents = d.GetAsString(PdfName.Contents).GetOriginalBytes();
            var type = sub == "/ETSI.CAdES.detached" ? SBPDFSecurity.TSBPDFPublicKeySignatureType.pstCAdES
                     : sub == "/ETSI.RFC3161" ? SBPDFSecurity.TSBPDFPublicKeySignatureType.pstTimestampToken
                     : SBPDFSecurity.TSBPDFPublicKeySignatureType.pstPDFStandart;
            sig.Handler = new SBPAdES.TElPDFAdvancedPublicKeySecurityHandler();
            sig.Handler.Load(type, d.GetAsName(PdfName.Filter)?.ToString().TrimStart('/') ?? "", contents, signedData.ToArray());
            return sig;
        }

        internal byte[] SignInto(byte[] pdf)
        {
            var h = Handler ?? throw new SBUtils.ESecureBlackboxError("The signature has no handler");
            var cert = h.CertStorage?.list.FirstOrDefault(c => c.PrivateKeyExists) ?? throw new SBUtils.ESecureBlackboxError("No certificate with a private key in CertStorage");
            var reader = new PdfReader(pdf);
            var output = new MemoryStream();
            var stamper = PdfStamper.CreateSignature(reader, output, '\0', null, true);
            var sap = stamper.SignatureAppearance;
            DateTime when = SigningTime == DateTime.MinValue ? DateTime.UtcNow : SigningTime;
            sap.SignDate = when.ToLocalTime();
            sap.Reason = Reason;
            // A visible signature always goes into one fixed box near the lower-left corner of
            // page 1, using iTextSharp's default appearance. SecureBlackbox instead lets the
            // caller choose where the widget goes and how it looks.
            if (!Invisible) sap.SetVisibleSignature(new iTextSharp.text.Rectangle(36, 36, 236, 96), 1, null);
            string subFilter = h.SignatureType == SBPDFSecurity.TSBPDFPublicKeySignatureType.pstCAdES ? "ETSI.CAdES.detached" : "adbe.pkcs7.detached";
            var dic = new PdfSignature(new PdfName(string.IsNullOrEmpty(h.CustomName) ? "Adobe.PPKLite" : h.CustomName), new PdfName(subFilter));
            dic.Date = new PdfDate(sap.SignDate);
            if (!string.IsNullOrEmpty(Reason)) dic.Reason = Reason;
            if (!string.IsNullOrEmpty(AuthorName)) dic.Name = AuthorName;
            sap.CryptoDictionary = dic;
            int reserved = 8192 + h.CertStorage.list.Sum(c => c.CertificateSize) * 2 + (h.TSPClient != null ? 8192 : 0);
            var exc = new System.util.NullValueDictionary<PdfName, int>();
            exc[PdfName.Contents] = reserved * 2 + 2;
            sap.PreClose(exc);
            var range = new MemoryStream(); var rs = sap.RangeStream; var buf = new byte[8192]; int n;
            while ((n = rs.Read(buf, 0, buf.Length)) > 0) range.Write(buf, 0, n);   // returns -1 at the end

            var cms = new TElSignedCMSMessage();
            byte[] data = range.ToArray();
            cms.CreateNew(data, 0, data.Length);
            cms.Detached = true;
            int i = cms.AddSignature();
            var s = cms.Signatures[i];
            s.DigestAlgorithm = s.FingerprintAlgorithm = h.HashAlgorithm;
            if (h.SignatureType != SBPDFSecurity.TSBPDFPublicKeySignatureType.pstCAdES) s.SigningTime = when.ToUniversalTime();
            var chain = new TElMemoryCertStorage();
            foreach (var c in h.CertStorage.list) chain.Add(c, false);
            s.Sign(cert, chain);
            if (h.TSPClient != null) s.AddTimestamp(h.TSPClient);
            var ms = new MemoryStream(); cms.Save(ms);
            byte[] der = ms.ToArray();
            if (der.Length > reserved) throw new SBUtils.ESecureBlackboxError("Signature larger than the space reserved for it");
            var padded = new byte[reserved]; Array.Copy(der, padded, der.Length);
            var upd = new PdfDictionary();
            upd.Put(PdfName.Contents, new PdfString(padded).SetHexWriting(true));
            sap.Close(upd);
            return output.ToArray();
        }
    }
}

namespace SBPDFSecurity
{
    [StandardModule]
    public static class __Global
    {
        /// <summary>Nothing to set up; kept for the callers.</summary>
        public static void Initialize() { }
    }

    public enum TSBPDFPublicKeySignatureType { pstPDFStandart, pstCAdES, pstTimestampToken }

    /// <summary>PDF public-key signature handler: signs with the certificate in CertStorage.</summary>
    public class TElPDFPublicKeySecurityHandler
    {
        internal TElSignedCMSMessage cms;
        internal SBTSPClient.TElClientTSPInfo token;
        internal byte[] signedBytes;

        public TElMemoryCertStorage CertStorage { get; set; }
        public TSBPDFPublicKeySignatureType SignatureType { get; set; } = TSBPDFPublicKeySignatureType.pstPDFStandart;
        public string CustomName { get; set; } = "";
        public SBTSPClient.TElCustomTSPClient TSPClient { get; set; }
        public int HashAlgorithm { get; set; } = 28932;

        internal TSBCMSAdvancedSignatureValidity details = TSBCMSAdvancedSignatureValidity.casvUnknown;

        internal void Load(TSBPDFPublicKeySignatureType type, string filter, byte[] contents, byte[] signedData)
        {
            SignatureType = type; CustomName = filter; signedBytes = signedData;
            cms = new TElSignedCMSMessage();
            cms.Open(new MemoryStream(contents));
            if (type == TSBPDFPublicKeySignatureType.pstTimestampToken)
            {
                token = new SBTSPClient.TElClientTSPInfo();
                if (token.ParseCMS(contents) != 0) token = null;
            }
            else if (cms.Detached) cms.Content.Init(signedData, 0, signedData.Length);
        }

        internal bool Check()
        {
            if (cms == null) { details = TSBCMSAdvancedSignatureValidity.casvFailure; return false; }
            if (SignatureType == TSBPDFPublicKeySignatureType.pstTimestampToken)
            {
                bool ok = token != null && token.VerifyToken() && SecureBlackbox.Alg.Hash(token.HashAlgorithm, signedBytes).SequenceEqual(token.HashedData);
                details = ok ? TSBCMSAdvancedSignatureValidity.casvValid : TSBCMSAdvancedSignatureValidity.casvBadTimestamp;
                return ok;
            }
            details = cms.SignatureCount == 0 ? TSBCMSAdvancedSignatureValidity.casvSignerNotFound : cms.Signatures[0].Validate();
            if (details == TSBCMSAdvancedSignatureValidity.casvValid && this is SBPAdES.TElPDFAdvancedPublicKeySecurityHandler a && !a.IgnoreChainValidationErrors && !ChainTrusted())
                details = TSBCMSAdvancedSignatureValidity.casvChainValidationFailed;
            return details == TSBCMSAdvancedSignatureValidity.casvValid;
        }

        /// <summary>
        /// The signer's chain, built from the signature's certificates and the "CA" and "ROOT" stores, reaches a
        /// certificate of the "ROOT" store (Windows' trusted roots).
        /// </summary>
        bool ChainTrusted()
        {
            var stores = new SBWinCertStorage.TElWinCertStorage();
            stores.SystemStores.Add("ROOT");
            var roots = stores.list.ToList();
            stores.SystemStores.Add("CA");
            var pool = cms.Certificates.list.Concat(stores.list).ToList();
            var cert = GetSignerCertificate();
            for (int n = 0; cert != null && n < 10; n++)
            {
                if (roots.Any(r => r.Cert.Equals(cert.Cert))) return true;
                var c = cert;
                cert = pool.FirstOrDefault(p => !p.Cert.Equals(c.Cert) && p.Cert.SubjectDN.Equivalent(c.Cert.IssuerDN) && Signs(p, c));
            }
            return false;
        }

        static bool Signs(TElX509Certificate issuer, TElX509Certificate cert)
        {
            try { cert.Cert.Verify(issuer.Cert.GetPublicKey()); return true; } catch (Exception) { return false; }
        }

        public TElX509Certificate GetSignerCertificate()
        {
            if (cms == null || cms.SignatureCount == 0) return null;
            int i = cms.Certificates.FindFirst(cms.Signatures[0].Signer.Lookup());
            return i < 0 ? null : cms.Certificates.Certificates[i];
        }
    }
}

namespace SBPAdES
{
    [StandardModule]
    public static class __Global
    {
        /// <summary>Nothing to set up; kept for the callers.</summary>
        public static void Initialize() { }
    }

    /// <summary>The handler of a signature read from a PDF: its CMS, validation result and signer.</summary>
    public class TElPDFAdvancedPublicKeySecurityHandler : SBPDFSecurity.TElPDFPublicKeySecurityHandler
    {
        /// <summary>
        /// Only stored: nothing in this stub reads it, so no revocation data is fetched or
        /// embedded. SecureBlackbox collects revocation information while signing when this is set.
        /// </summary>
        public bool AutoCollectRevocationInfo { get; set; }
        public bool IgnoreChainValidationErrors { get; set; }
        /// <summary>
        /// Only stored: Check never reads it, so the signature and chain are always judged as of
        /// now. SecureBlackbox validates as of this moment when it is set.
        /// </summary>
        public DateTime ValidationMoment { get; set; }
        public TSBCMSAdvancedSignatureValidity ValidationDetails => details;
        public TElSignedCMSMessage CMS => cms;
    }
}
