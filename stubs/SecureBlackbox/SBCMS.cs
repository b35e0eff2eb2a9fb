// Stand-in for SecureBlackbox (not to be had): SBCMS, SBPKCS7Utils, SBPKICommon and the SBDC* split
// signing (CMS SignedData with CAdES attributes, co-signing, hash-only signing, timestamps), real work
// done by BouncyCastle.Cryptography.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using Microsoft.VisualBasic.CompilerServices;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Security;
using SBCustomCertStorage;
using SBDC;
using SBPKCS7Utils;
using SBPKICommon;
using SBRDN;
using SBTSPClient;
using SBX509;
using Attribute = Org.BouncyCastle.Asn1.Cms.Attribute;
using ContentInfo = Org.BouncyCastle.Asn1.Cms.ContentInfo;
using SignedData = Org.BouncyCastle.Asn1.Cms.SignedData;
using SignerInfo = Org.BouncyCastle.Asn1.Cms.SignerInfo;
using Alg = SecureBlackbox.Alg;
using Time = Org.BouncyCastle.Asn1.Cms.Time;

namespace SBPKCS7Utils
{
    public enum TSBPKCS7IssuerType { itIssuerAndSerialNumber = 0, itSubjectKeyIdentifier = 1 }

    public class TElByteArrayList
    {
        internal readonly List<byte[]> items = new List<byte[]>();
        public int Add(byte[] Value) { items.Add(Value); return items.Count - 1; }
        public int Count => items.Count;
        public byte[] this[int i] { get => items[i]; set => items[i] = value; }
        public void Clear() => items.Clear();
    }

    /// <summary>CMS attributes: Attributes(i) is the type OID (content octets), Values(i) its DER-encoded values.</summary>
    public class TElPKCS7Attributes
    {
        readonly List<byte[]> types = new List<byte[]>();
        readonly List<TElByteArrayList> values = new List<TElByteArrayList>();

        public int Count
        {
            get => types.Count;
            set
            {
                while (types.Count < value) { types.Add(new byte[0]); values.Add(new TElByteArrayList()); }
                if (types.Count > value) { types.RemoveRange(value, types.Count - value); values.RemoveRange(value, values.Count - value); }
            }
        }

        public IndexedList<byte[]> Attributes => new IndexedList<byte[]>(i => types[i], () => types.Count, (i, v) => types[i] = v);
        public IndexedList<TElByteArrayList> Values => new IndexedList<TElByteArrayList>(i => values[i], () => values.Count);

        public int FindAttribute(byte[] OID) => types.FindIndex(t => t.SequenceEqual(OID));

        internal void Add(Attribute a)
        {
            Count++;
            types[Count - 1] = SecureBlackbox.Der.Contents(a.AttrType.GetEncoded());
            foreach (Asn1Encodable v in a.AttrValues) values[Count - 1].Add(v.GetEncoded(Asn1Encodable.DL));
        }

        internal IEnumerable<Attribute> ToAsn1()
        {
            for (int i = 0; i < types.Count; i++)
                if (types[i].Length > 0)
                    yield return new Attribute(DerObjectIdentifier.FromContents(types[i]),
                        new DerSet(values[i].items.Select(b => (Asn1Encodable)Asn1Object.FromByteArray(b)).ToArray()));
        }
    }
}

namespace SBPKICommon
{
    public enum TSBCMSAdvancedSignatureValidity
    {
        casvValid, casvSignatureCorrupted, casvSignerNotFound, casvIncompleteChain, casvBadCountersignature,
        casvBadTimestamp, casvCertificateExpired, casvCertificateRevoked, casvCertificateCorrupted, casvUntrustedCA,
        casvRevInfoNotFound, casvTimestampInfoNotFound, casvFailure, casvCertificateMalformed, casvUnknown,
        casvChainValidationFailed
    }
}

namespace SBCMS
{
    public enum TSBCMSTimestampType { ttsUnknown, ttsGeneric, ttsESC, ttsCertsAndCRLs, ttsArchive, ttsArchive2 }
    public enum TSBASN1DirectoryStringEncoding { dseDefault = 0, dsePrintable = 1, dseBMP = 2, dseUTF8 = 3 }
    public enum TSBSigPolicyQualifierType { sqtCPSUri, sqtUserNotice }

    [StandardModule]
    public static class __Global
    {
        /// <summary>SigningOptions bit: sign with an RSA key-transport certificate (RSA keys are used as given).</summary>
        public const int SIGNOPT_BF_RSA_SIGN_BY_KEY_TRANS_CERT = 0x100;
    }

    internal static class Oids
    {
        public const string Data = "1.2.840.113549.1.7.1", SignedData = "1.2.840.113549.1.7.2";
        public const string ContentType = "1.2.840.113549.1.9.3", MessageDigest = "1.2.840.113549.1.9.4", SigningTime = "1.2.840.113549.1.9.5";
        public const string SigningCert = "1.2.840.113549.1.9.16.2.12", SigningCertV2 = "1.2.840.113549.1.9.16.2.47";
        public const string Policy = "1.2.840.113549.1.9.16.2.15", Commitment = "1.2.840.113549.1.9.16.2.16", Location = "1.2.840.113549.1.9.16.2.17";
        public const string RevRefs = "1.2.840.113549.1.9.16.2.22", SigTimestamp = "1.2.840.113549.1.9.16.2.14";
        public const string EscTimestamp = "1.2.840.113549.1.9.16.2.25", CertCrlTimestamp = "1.2.840.113549.1.9.16.2.26";
        public const string ArchiveTimestamp = "1.2.840.113549.1.9.16.2.27", ArchiveTimestamp2 = "1.2.840.113549.1.9.16.2.48";
        public const string SpqUri = "1.2.840.113549.1.9.16.5.1", SpqUnotice = "1.2.840.113549.1.9.16.5.2";
        public static DerObjectIdentifier O(string s) => new DerObjectIdentifier(s);
        public static byte[] Bytes(DerObjectIdentifier o) => SecureBlackbox.Der.Contents(o.GetEncoded());
        public static DerObjectIdentifier FromBytes(byte[] b) => DerObjectIdentifier.FromContents(b);
    }

    /// <summary>The encapsulated content (or, with ContentIsHash, the precomputed digest).</summary>
    public class TElCMSContent
    {
        internal byte[] data = new byte[0];
        public bool ContentIsHash { get; set; }

        public void Init(Stream Data, long Offset, long Count)
        {
            if (Data.CanSeek) Data.Position = Offset;
            var buf = new byte[Count]; int n = 0, r;
            while (n < Count && (r = Data.Read(buf, n, (int)(Count - n))) > 0) n += r;
            data = n == Count ? buf : buf.Take(n).ToArray();
            ContentIsHash = false;
        }

        public void Init(byte[] Data, int Offset, int Count)
        {
            data = new byte[Count];
            Array.Copy(Data, Offset, data, 0, Count);
            ContentIsHash = false;
        }

        public int Size => data.Length;

        public int Read(byte[] Buffer, int Offset, int Count)
        {
            int n = Math.Min(Count, data.Length);
            Array.Copy(data, 0, Buffer, Offset, n);
            return n;
        }
    }

    public class TElSignedCMSMessage : IDisposable
    {
        internal readonly List<TElCMSSignature> sigs = new List<TElCMSSignature>();
        Asn1Set crls;

        public TElMemoryCertStorage Certificates { get; } = new TElMemoryCertStorage();
        public TElCMSContent Content { get; private set; } = new TElCMSContent();
        public bool Detached { get; set; }
        public int SignatureCount => sigs.Count;
        public IndexedList<TElCMSSignature> Signatures => new IndexedList<TElCMSSignature>(i => sigs[i], () => sigs.Count);

        /// <summary>Starts a new message over Source (a Stream, a Byte() or Nothing), Count bytes from Offset.</summary>
        public void CreateNew(object Source, long Offset, long Count)
        {
            Close();
            if (Source is Stream s) Content.Init(s, Offset, Count);
            else if (Source is byte[] b) Content.Init(b, (int)Offset, (int)Count);
            else if (Source != null) throw new SBUtils.ESecureBlackboxError("Unsupported source " + Source.GetType());
        }

        public void CreateNew(Stream Source, long Offset, long Count) => CreateNew((object)Source, Offset, Count);

        public int Open(Stream Source)
        {
            Close();
            try
            {
                var ci = ContentInfo.GetInstance(Asn1Object.FromStream(Source));
                if (ci.ContentType.Id != Oids.SignedData) throw new SBUtils.ESecureBlackboxError("Not a CMS SignedData message");
                var sd = SignedData.GetInstance(ci.Content);
                var content = sd.EncapContentInfo.Content;
                Detached = content == null;
                if (content != null) Content.data = Asn1OctetString.GetInstance(content).GetOctets();
                if (sd.Certificates != null)
                    foreach (Asn1Encodable e in sd.Certificates)
                        if (e.ToAsn1Object() is Asn1Sequence)
                            Certificates.list.Add(TElX509Certificate.From(new Org.BouncyCastle.X509.X509Certificate(X509CertificateStructure.GetInstance(e))));
                crls = sd.CRLs;
                foreach (Asn1Encodable e in sd.SignerInfos) sigs.Add(TElCMSSignature.Parse(this, SignerInfo.GetInstance(e)));
                return 0;
            }
            catch (SBUtils.ESecureBlackboxError) { throw; }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Invalid CMS message: " + e.Message, e); }
        }

        public int AddSignature()
        {
            sigs.Add(new TElCMSSignature(this));
            return sigs.Count - 1;
        }

        public int Save(Stream Dest)
        {
            var digests = new Asn1EncodableVector();
            foreach (var d in sigs.Select(s => s.DigestAlgorithm).Distinct()) digests.Add(new AlgorithmIdentifier(Oids.O(Alg.Oid(d)), DerNull.Instance));
            var encap = new ContentInfo(Oids.O(Oids.Data), Detached || Content.ContentIsHash ? null : new DerOctetString(Content.data));
            var certs = Certificates.Count == 0 ? null : new DerSet(Certificates.list.Select(c => (Asn1Encodable)c.Cert.CertificateStructure).ToArray());
            // a DL set keeps the signers in their order (a DER set would sort them)
            var signers = DLSet.FromVector(new Asn1EncodableVector(sigs.Select(s => (Asn1Encodable)s.ToSignerInfo()).ToArray()));
            var sd = new SignedData(new DerSet(digests), encap, certs, crls, signers);
            byte[] der = new ContentInfo(Oids.O(Oids.SignedData), sd).GetEncoded(Asn1Encodable.DL);
            Dest.Write(der, 0, der.Length);
            return 0;
        }

        internal byte[] ContentDigest(int alg) => Content.ContentIsHash ? Content.data : Alg.Hash(alg, Content.data);
        internal bool HasContent => Content.ContentIsHash || Content.data.Length > 0 || !Detached;

        public void Close()
        {
            sigs.Clear(); Certificates.Clear(); crls = null; Content = new TElCMSContent(); Detached = false;
        }

        public void Dispose() => Close();
    }

    public class TElCMSSignerIdentifier
    {
        public TSBPKCS7IssuerType IssuerType { get; internal set; }
        public byte[] SerialNumber { get; internal set; } = new byte[0];
        public TElRelativeDistinguishedName Issuer { get; } = new TElRelativeDistinguishedName();
        public byte[] SubjectKeyIdentifier { get; internal set; } = new byte[0];

        internal void From(SignerIdentifier sid)
        {
            if (sid.IsTagged)
            {
                IssuerType = TSBPKCS7IssuerType.itSubjectKeyIdentifier;
                SubjectKeyIdentifier = Asn1OctetString.GetInstance(sid.ID).GetOctets();
            }
            else
            {
                IssuerType = TSBPKCS7IssuerType.itIssuerAndSerialNumber;
                var ias = IssuerAndSerialNumber.GetInstance(sid.ID);
                SerialNumber = ias.SerialNumber.Value.ToByteArrayUnsigned();
                Issuer.Assign(TElRelativeDistinguishedName.From(ias.Issuer));
            }
        }

        internal TElCertificateLookup Lookup()
        {
            var l = new TElCertificateLookup();
            if (IssuerType == TSBPKCS7IssuerType.itIssuerAndSerialNumber)
            {
                l.SerialNumber = SerialNumber; l.IssuerRDN.Assign(Issuer);
                l.Criteria = SBCustomCertStorage.__Global.SB_CERT_CRITERIA_ISSUER_NAME_AND_SERIAL_NUMBER_OR_SUBJECT_KEY_IDENTIFIER;
            }
            else { l.SubjectKeyIdentifier = SubjectKeyIdentifier; l.Criteria = TSBLookupCriteria.crSubjectKeyIdentifier; }
            return l;
        }
    }

    public class TElCMSHashValue
    {
        public int HashAlgorithm { get; set; } = 28932;
        public byte[] HashValue { get; set; }

        internal Asn1Encodable ToAsn1() =>
            new DerSequence(new AlgorithmIdentifier(Oids.O(Alg.Oid(HashAlgorithm))), new DerOctetString(HashValue ?? new byte[0]));

        internal void From(Asn1Encodable e)
        {
            if (e is Asn1OctetString o) { HashAlgorithm = 28929; HashValue = o.GetOctets(); return; }
            var s = Asn1Sequence.GetInstance(e);
            HashAlgorithm = Alg.ByOid(AlgorithmIdentifier.GetInstance(s[0]).Algorithm.Id);
            HashValue = Asn1OctetString.GetInstance(s[1]).GetOctets();
        }
    }

    public class TElSigPolicyQualifierInfo
    {
        public string URI { get; set; }
        public TSBSigPolicyQualifierType QualifierType { get; set; }
    }

    public class TElSignaturePolicy
    {
        readonly List<TElSigPolicyQualifierInfo> q = new List<TElSigPolicyQualifierInfo>();
        public bool Included { get; set; }
        public bool Signed { get; set; }
        public byte[] PolicyIdentifier { get; set; } = new byte[0];
        public TElCMSHashValue PolicyHash { get; } = new TElCMSHashValue();
        public int AddQualifier() { q.Add(new TElSigPolicyQualifierInfo()); return q.Count - 1; }
        public IndexedList<TElSigPolicyQualifierInfo> Qualifiers => new IndexedList<TElSigPolicyQualifierInfo>(i => q[i], () => q.Count);

        internal Asn1Encodable ToAsn1()
        {
            var v = new Asn1EncodableVector(Oids.FromBytes(PolicyIdentifier), PolicyHash.ToAsn1());
            var quals = q.Where(x => x.QualifierType == TSBSigPolicyQualifierType.sqtCPSUri && x.URI != null)
                         .Select(x => (Asn1Encodable)new DerSequence(Oids.O(Oids.SpqUri), new DerIA5String(x.URI))).ToArray();
            if (quals.Length > 0) v.Add(new DerSequence(quals));
            return new DerSequence(v);
        }

        internal void From(Asn1Encodable e)
        {
            var s = Asn1Sequence.GetInstance(e);
            PolicyIdentifier = Oids.Bytes(DerObjectIdentifier.GetInstance(s[0]));
            PolicyHash.From(s[1]);
            q.Clear();
            if (s.Count > 2)
                foreach (Asn1Encodable qe in Asn1Sequence.GetInstance(s[2]))
                {
                    var qs = Asn1Sequence.GetInstance(qe);
                    bool uri = DerObjectIdentifier.GetInstance(qs[0]).Id == Oids.SpqUri;
                    q.Add(new TElSigPolicyQualifierInfo { QualifierType = uri ? TSBSigPolicyQualifierType.sqtCPSUri : TSBSigPolicyQualifierType.sqtUserNotice, URI = uri ? ((IAsn1String)qs[1]).GetString() : null });
                }
        }
    }

    public class TElCommitmentTypeIndication
    {
        public bool Included { get; set; }
        public bool Signed { get; set; }
        public TElByteArrayList CustomIdentifiers { get; } = new TElByteArrayList();

        internal Asn1Encodable[] ToAsn1() => CustomIdentifiers.items.Select(o => (Asn1Encodable)new DerSequence(Oids.FromBytes(o))).ToArray();
        internal void From(Asn1Set values)
        {
            CustomIdentifiers.Clear();
            foreach (Asn1Encodable v in values) CustomIdentifiers.Add(Oids.Bytes(DerObjectIdentifier.GetInstance(Asn1Sequence.GetInstance(v)[0])));
        }
    }

    public class TElDirectoryString
    {
        public TSBASN1DirectoryStringEncoding Encoding { get; set; } = TSBASN1DirectoryStringEncoding.dseUTF8;
        public string Value { get; set; } = "";

        internal Asn1Encodable ToAsn1()
        {
            switch (Encoding)
            {
                case TSBASN1DirectoryStringEncoding.dsePrintable: return new DerPrintableString(Value);
                case TSBASN1DirectoryStringEncoding.dseBMP: return new DerBmpString(Value);
                default: return new DerUtf8String(Value);
            }
        }
    }

    public class TElSignerLocation
    {
        public bool Included { get; set; }
        public bool Signed { get; set; }
        public TElDirectoryString CountryName { get; } = new TElDirectoryString();
        public TElDirectoryString LocalityName { get; } = new TElDirectoryString();

        internal Asn1Encodable ToAsn1()
        {
            var v = new Asn1EncodableVector();
            if (CountryName.Value.Length > 0) v.Add(new DerTaggedObject(true, 0, CountryName.ToAsn1()));
            if (LocalityName.Value.Length > 0) v.Add(new DerTaggedObject(true, 1, LocalityName.ToAsn1()));
            return new DerSequence(v);
        }

        internal void From(Asn1Encodable e)
        {
            foreach (Asn1Encodable x in Asn1Sequence.GetInstance(e))
            {
                var t = Asn1TaggedObject.GetInstance(x);
                string val = ((IAsn1String)t.GetExplicitBaseObject()).GetString();
                if (t.TagNo == 0) CountryName.Value = val; else if (t.TagNo == 1) LocalityName.Value = val;
            }
        }
    }

    public class TElCMSCRLIdentifier
    {
        public TElRelativeDistinguishedName Issuer { get; } = new TElRelativeDistinguishedName();
        public DateTime Time { get; set; }
        public int Number { get; set; }
    }

    public class TElCMSCRLValidatedID
    {
        public TElCMSHashValue CRLHash { get; } = new TElCMSHashValue();
        public TElCMSCRLIdentifier CRLIdentifier { get; } = new TElCMSCRLIdentifier();

        internal Asn1Encodable ToAsn1() => new DerSequence(
            CRLHash.HashAlgorithm == 28929 ? new DerOctetString(CRLHash.HashValue ?? new byte[0]) : CRLHash.ToAsn1(),
            new DerSequence(CRLIdentifier.Issuer.ToX509Name(), new DerUtcTime(CRLIdentifier.Time.ToUniversalTime(), 2049), DerInteger.ValueOf(CRLIdentifier.Number)));
    }

    public class TElCMSRevocationRef
    {
        readonly List<TElCMSCRLValidatedID> ids = new List<TElCMSCRLValidatedID>();
        public int AddCRLID() { ids.Add(new TElCMSCRLValidatedID()); return ids.Count - 1; }
        public IndexedList<TElCMSCRLValidatedID> CRLIDs => new IndexedList<TElCMSCRLValidatedID>(i => ids[i], () => ids.Count);

        // CrlOcspRef ::= SEQUENCE { crlids [0] CRLListID }; CRLListID ::= SEQUENCE { crls SEQUENCE OF CrlValidatedID }
        internal Asn1Encodable ToAsn1() =>
            new DerSequence(new DerTaggedObject(true, 0, new DerSequence(new DerSequence(ids.Select(i => i.ToAsn1()).ToArray()))));
    }

    public class TElCMSRevocationRefs
    {
        readonly List<TElCMSRevocationRef> refs = new List<TElCMSRevocationRef>();
        public bool Included { get; set; }
        public int Add() { refs.Add(new TElCMSRevocationRef()); return refs.Count - 1; }
        public IndexedList<TElCMSRevocationRef> Refs => new IndexedList<TElCMSRevocationRef>(i => refs[i], () => refs.Count);
        internal int Count => refs.Count;
        internal Attribute ToAsn1() => new Attribute(Oids.O(Oids.RevRefs), new DerSet(new DerSequence(refs.Select(r => r.ToAsn1()).ToArray())));
    }

    public class TElCMSAttributeFlags
    {
        public bool Included { get; internal set; }
        public bool Signed { get; internal set; }
    }

    public class TElCMSTimestamp
    {
        internal readonly string attrOid;
        internal readonly byte[] token;
        readonly byte[] stamped;

        internal TElCMSTimestamp(string oid, byte[] tokenDer, byte[] stampedData)
        {
            attrOid = oid; token = tokenDer; stamped = stampedData;
            Info = new TElClientTSPInfo();
            if (Info.ParseCMS(tokenDer) != 0) throw new SBUtils.ESecureBlackboxError("Invalid timestamp token");
        }

        public TElClientTSPInfo Info { get; }
        public TElMemoryCertStorage Certificates => Info.Certificates;

        public TSBCMSTimestampType TimestampType
        {
            get
            {
                switch (attrOid)
                {
                    case Oids.SigTimestamp: return TSBCMSTimestampType.ttsGeneric;
                    case Oids.EscTimestamp: return TSBCMSTimestampType.ttsESC;
                    case Oids.CertCrlTimestamp: return TSBCMSTimestampType.ttsCertsAndCRLs;
                    case Oids.ArchiveTimestamp: return TSBCMSTimestampType.ttsArchive;
                    case Oids.ArchiveTimestamp2: return TSBCMSTimestampType.ttsArchive2;
                    default: return TSBCMSTimestampType.ttsUnknown;
                }
            }
        }

        /// <summary>True when the token's signature checks out and (for a signature timestamp) it covers the signature value.</summary>
        public bool Validate
        {
            get
            {
                if (!Info.VerifyToken()) return false;
                if (attrOid != Oids.SigTimestamp || stamped == null) return true;
                try { return Alg.Hash(Info.HashAlgorithm, stamped).SequenceEqual(Info.HashedData); }
                catch (SBUtils.ESecureBlackboxError) { return false; }   // imprint made with a digest not known here
            }
        }
    }

    /// <summary>One SignerInfo: its CAdES and custom attributes, signing, verifying and timestamps.</summary>
    public class TElCMSSignature
    {
        TElSignedCMSMessage owner;
        Asn1Set signedAttrs;          // as signed (or prepared by InitiateAsyncSign)
        byte[] signature;             // empty while an asynchronous signature is pending
        List<TElCMSTimestamp> timestamps = new List<TElCMSTimestamp>();

        internal TElCMSSignature(TElSignedCMSMessage m) { owner = m; }

        public int DigestAlgorithm { get; set; } = 28932;
        public int FingerprintAlgorithm { get; set; } = 28932;
        public int PublicKeyAlgorithm { get; set; } = SBUtils.__Global.SB_CERT_ALGORITHM_SHA256_RSA_ENCRYPTION;
        public int SigningOptions { get; set; }
        public DateTime SigningTime { get; set; }
        public byte[] MessageDigest { get; private set; } = new byte[0];
        public TElCMSSignerIdentifier Signer { get; private set; } = new TElCMSSignerIdentifier();
        public TElSignaturePolicy SignaturePolicy { get; private set; } = new TElSignaturePolicy();
        public TElCommitmentTypeIndication CommitmentTypeIndication { get; private set; } = new TElCommitmentTypeIndication();
        public TElSignerLocation SignerLocation { get; private set; } = new TElSignerLocation();
        public TElCMSRevocationRefs RevocationRefs { get; private set; } = new TElCMSRevocationRefs();
        public TElCMSAttributeFlags SigningCertificate { get; private set; } = new TElCMSAttributeFlags();
        public TElPKCS7Attributes CustomSignedAttributes { get; private set; } = new TElPKCS7Attributes();
        public TElPKCS7Attributes CustomUnsignedAttributes { get; private set; } = new TElPKCS7Attributes();
        public int TimestampCount => timestamps.Count;
        public IndexedList<TElCMSTimestamp> Timestamps => new IndexedList<TElCMSTimestamp>(i => timestamps[i], () => timestamps.Count);

        /// <summary>Copies another message's signer (already signed) into this slot.</summary>
        public void Assign(TElCMSSignature Source)
        {
            var o = owner;
            foreach (var f in typeof(TElCMSSignature).GetFields(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic))
                f.SetValue(this, f.GetValue(Source));
            owner = o;
            timestamps = new List<TElCMSTimestamp>(Source.timestamps);
        }

        static Attribute Attr(string oid, params Asn1Encodable[] values) => new Attribute(Oids.O(oid), new DerSet(values));

        Asn1Set BuildSignedAttrs(TElX509Certificate cert)
        {
            MessageDigest = owner.ContentDigest(DigestAlgorithm);
            var v = new List<Attribute>
            {
                Attr(Oids.ContentType, Oids.O(Oids.Data)),
                Attr(Oids.MessageDigest, new DerOctetString(MessageDigest)),
            };
            if (SigningTime != DateTime.MinValue) v.Add(Attr(Oids.SigningTime, new Time(DateTime.SpecifyKind(SigningTime, DateTimeKind.Utc))));
            if (cert != null)
            {
                var issuerSerial = new IssuerSerial(new GeneralNames(new GeneralName(cert.Cert.IssuerDN)), new DerInteger(cert.Cert.SerialNumber));
                if (FingerprintAlgorithm == 28929)
                    v.Add(Attr(Oids.SigningCert, new DerSequence(new DerSequence(new DerSequence(new DerOctetString(Alg.Hash(28929, cert.CertificateBinary)), issuerSerial)))));
                else
                    v.Add(Attr(Oids.SigningCertV2, new DerSequence(new DerSequence(new DerSequence(
                        new AlgorithmIdentifier(Oids.O(Alg.Oid(FingerprintAlgorithm))), new DerOctetString(Alg.Hash(FingerprintAlgorithm, cert.CertificateBinary)), issuerSerial)))));
                SigningCertificate.Included = SigningCertificate.Signed = true;
            }
            v.AddRange(CadesAttrs(true));
            v.AddRange(CustomSignedAttributes.ToAsn1());
            return new DerSet(v.ToArray());
        }

        IEnumerable<Attribute> CadesAttrs(bool signed)
        {
            if (SignaturePolicy.Included && SignaturePolicy.Signed == signed && SignaturePolicy.PolicyIdentifier.Length > 0)
                yield return Attr(Oids.Policy, SignaturePolicy.ToAsn1());
            if (CommitmentTypeIndication.Included && CommitmentTypeIndication.Signed == signed && CommitmentTypeIndication.CustomIdentifiers.Count > 0)
                yield return Attr(Oids.Commitment, CommitmentTypeIndication.ToAsn1());
            if (SignerLocation.Included && SignerLocation.Signed == signed)
                yield return Attr(Oids.Location, SignerLocation.ToAsn1());
        }

        /// <summary>Signs with Cert's private key; Cert and Chain are added to the message's certificates.</summary>
        public int Sign(TElX509Certificate Cert, TElMemoryCertStorage Chain)
        {
            if (Cert == null || Cert.PrivateKey == null) throw new SBUtils.ESecureBlackboxError("The signing certificate has no private key");
            if (!owner.HasContent) throw new SBUtils.ESecureBlackboxError("No content to sign");
            try
            {
                SetSigner(Cert);
                signedAttrs = BuildSignedAttrs(Cert);
                var s = SignerUtilities.GetSigner(Alg.SignerName(DigestAlgorithm, Cert.PrivateKey));
                s.Init(true, Cert.PrivateKey);
                byte[] tbs = signedAttrs.GetEncoded(Asn1Encodable.DL);
                s.BlockUpdate(tbs, 0, tbs.Length);
                signature = s.GenerateSignature();
            }
            catch (SBUtils.ESecureBlackboxError) { throw; }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Signing failed: " + e.Message, e); }
            if (Chain != null) foreach (var c in Chain.list) owner.Certificates.Add(c, false);
            return 0;
        }

        void SetSigner(TElX509Certificate cert)
        {
            owner.Certificates.Add(cert, false);
            Signer = new TElCMSSignerIdentifier { IssuerType = TSBPKCS7IssuerType.itIssuerAndSerialNumber, SerialNumber = cert.SerialNumber };
            Signer.Issuer.Assign(cert.IssuerRDN);
        }

        /// <summary>Prepares the signed attributes and hands out what a remote signer must sign.</summary>
        public void InitiateAsyncSign(ref TElDCAsyncState State)
        {
            if (!owner.HasContent) throw new SBUtils.ESecureBlackboxError("No content to sign");
            signedAttrs = BuildSignedAttrs(null);
            signature = new byte[0];
            State = new TElDCAsyncState { DigestAlgorithm = DigestAlgorithm, ToBeSigned = signedAttrs.GetEncoded(Asn1Encodable.DL) };
        }

        /// <summary>Puts the remote signer's certificate and signature value (from State) into this pending signature.</summary>
        public void CompleteAsyncSign(TElDCAsyncState State)
        {
            if (signedAttrs == null || signature == null || signature.Length > 0) throw new SBUtils.ESecureBlackboxError("This signature is not waiting for an asynchronous signature");
            if (State?.Certificate == null || State.SignatureValue == null) throw new SBUtils.ESecureBlackboxError("The asynchronous state carries no signature");
            byte[] tbs = signedAttrs.GetEncoded(Asn1Encodable.DL);
            if (State.ToBeSigned == null || !State.ToBeSigned.SequenceEqual(tbs)) throw new SBUtils.ESecureBlackboxError("The asynchronous state belongs to another signature");
            var cert = new TElX509Certificate(); cert.LoadFromBuffer(State.Certificate);
            DigestAlgorithm = State.DigestAlgorithm;
            if (!Verify(cert, tbs, State.SignatureValue)) throw new SBUtils.ESecureBlackboxError("The asynchronous signature does not verify");
            SetSigner(cert);
            foreach (var c in State.Chain) { var x = new TElX509Certificate(); x.LoadFromBuffer(c); owner.Certificates.Add(x, false); }
            signature = State.SignatureValue;
        }

        bool Verify(TElX509Certificate cert, byte[] data, byte[] sig)
        {
            var key = cert.Cert.GetPublicKey();
            var v = SignerUtilities.GetSigner(Alg.SignerName(DigestAlgorithm, key));
            v.Init(false, key);
            v.BlockUpdate(data, 0, data.Length);
            return v.VerifySignature(sig);
        }

        public TSBCMSAdvancedSignatureValidity Validate()
        {
            try
            {
                if (signature == null || signature.Length == 0) return TSBCMSAdvancedSignatureValidity.casvSignatureCorrupted;
                int idx = owner.Certificates.FindFirst(Signer.Lookup());
                if (idx < 0) return TSBCMSAdvancedSignatureValidity.casvSignerNotFound;
                var cert = owner.Certificates.list[idx];
                byte[] tbs;
                if (signedAttrs != null)
                {
                    if (owner.HasContent && !owner.ContentDigest(DigestAlgorithm).SequenceEqual(MessageDigest)) return TSBCMSAdvancedSignatureValidity.casvSignatureCorrupted;
                    tbs = signedAttrs.GetEncoded(Asn1Encodable.DL);
                }
                else tbs = owner.Content.data;
                if (!Verify(cert, tbs, signature)) return TSBCMSAdvancedSignatureValidity.casvSignatureCorrupted;
                if (timestamps.Any(t => !t.Validate)) return TSBCMSAdvancedSignatureValidity.casvBadTimestamp;
                return TSBCMSAdvancedSignatureValidity.casvValid;
            }
            catch (Exception) { return TSBCMSAdvancedSignatureValidity.casvFailure; }
        }

        /// <summary>Asks Client for an RFC 3161 token over the signature value and adds it as an unsigned attribute.</summary>
        public int AddTimestamp(TElCustomTSPClient Client)
        {
            if (signature == null || signature.Length == 0) throw new SBUtils.ESecureBlackboxError("Sign before adding a timestamp");
            int result = 0, failure = 0; byte[] reply = null;
            Client.Timestamp(Alg.Hash(Client.HashAlgorithm, signature), ref result, ref failure, ref reply);
            if (result != 0 || failure != 0 || reply == null || reply.Length == 0)
                throw new SBUtils.ESecureBlackboxError("Timestamp refused (status " + result + ", failure " + failure + ")");
            var ts = new TElCMSTimestamp(Oids.SigTimestamp, reply, signature);
            Client.SetLastInfo(ts.Info);
            timestamps.Add(ts);
            return timestamps.Count - 1;
        }

        internal static TElCMSSignature Parse(TElSignedCMSMessage m, SignerInfo si)
        {
            var s = new TElCMSSignature(m);
            s.Signer.From(si.SignerID);
            s.DigestAlgorithm = s.FingerprintAlgorithm = Alg.ByOid(si.DigestAlgorithm.Algorithm.Id);
            s.signature = si.Signature.GetOctets();
            s.signedAttrs = si.SignedAttrs;
            if (si.SignedAttrs != null)
                foreach (Asn1Encodable e in si.SignedAttrs) s.ReadAttr(Attribute.GetInstance(e), true);
            if (si.UnsignedAttrs != null)
                foreach (Asn1Encodable e in si.UnsignedAttrs) s.ReadAttr(Attribute.GetInstance(e), false);
            return s;
        }

        void ReadAttr(Attribute a, bool signed)
        {
            var first = a.AttrValues.Count > 0 ? a.AttrValues[0] : null;
            switch (a.AttrType.Id)
            {
                case Oids.ContentType when signed: return;
                case Oids.MessageDigest when signed: MessageDigest = Asn1OctetString.GetInstance(first).GetOctets(); return;
                case Oids.SigningTime when signed: SigningTime = DateTime.SpecifyKind(Time.GetInstance(first).ToDateTime().ToUniversalTime(), DateTimeKind.Utc); return;
                case Oids.SigningCert:
                case Oids.SigningCertV2: SigningCertificate.Included = true; SigningCertificate.Signed = signed; return;
                case Oids.Policy: SignaturePolicy.Included = true; SignaturePolicy.Signed = signed; SignaturePolicy.From(first); return;
                case Oids.Commitment: CommitmentTypeIndication.Included = true; CommitmentTypeIndication.Signed = signed; CommitmentTypeIndication.From(a.AttrValues); return;
                case Oids.Location: SignerLocation.Included = true; SignerLocation.Signed = signed; SignerLocation.From(first); return;
                case Oids.SigTimestamp:
                case Oids.EscTimestamp:
                case Oids.CertCrlTimestamp:
                case Oids.ArchiveTimestamp:
                case Oids.ArchiveTimestamp2:
                    if (!signed)
                    {
                        foreach (Asn1Encodable t in a.AttrValues) timestamps.Add(new TElCMSTimestamp(a.AttrType.Id, t.GetEncoded(Asn1Encodable.DL), signature));
                        return;
                    }
                    break;
            }
            (signed ? CustomSignedAttributes : CustomUnsignedAttributes).Add(a);
        }

        internal SignerInfo ToSignerInfo()
        {
            if (signedAttrs == null && signature == null) throw new SBUtils.ESecureBlackboxError("Signature " + owner.sigs.IndexOf(this) + " was never signed");
            var unsigned = new List<Attribute>(CadesAttrs(false));
            unsigned.AddRange(CustomUnsignedAttributes.ToAsn1());
            if (RevocationRefs.Included && RevocationRefs.Count > 0) unsigned.Add(RevocationRefs.ToAsn1());
            foreach (var g in timestamps.GroupBy(t => t.attrOid))
                unsigned.Add(new Attribute(Oids.O(g.Key), new DerSet(g.Select(t => (Asn1Encodable)Asn1Object.FromByteArray(t.token)).ToArray())));
            SignerIdentifier sid = Signer.IssuerType == TSBPKCS7IssuerType.itSubjectKeyIdentifier
                ? new SignerIdentifier(new Org.BouncyCastle.Asn1.X509.SubjectKeyIdentifier(Signer.SubjectKeyIdentifier))
                : new SignerIdentifier(new IssuerAndSerialNumber(Signer.Issuer.ToX509Name(), new DerInteger(new Org.BouncyCastle.Math.BigInteger(1, Signer.SerialNumber))));
            string sigAlg = PublicKeyAlgorithmOid();
            return new SignerInfo(sid, new AlgorithmIdentifier(Oids.O(Alg.Oid(DigestAlgorithm)), DerNull.Instance), signedAttrs,
                new AlgorithmIdentifier(Oids.O(sigAlg), DerNull.Instance), new DerOctetString(signature ?? new byte[0]),
                unsigned.Count > 0 ? new DerSet(unsigned.ToArray()) : null);
        }

        string PublicKeyAlgorithmOid()
        {
            int idx = owner.Certificates.FindFirst(Signer.Lookup());
            return idx >= 0 ? owner.Certificates.list[idx].Cert.CertificateStructure.SubjectPublicKeyInfo.Algorithm.Algorithm.Id : "1.2.840.113549.1.1.1";
        }
    }
}

namespace SBDC
{
    /// <summary>
    /// State of a split signature, as XML (TElDCXMLEncoding):
    /// &lt;DCAsyncState DigestAlgorithm="28932"&gt;&lt;ToBeSigned&gt;base64 DER of the signed attributes&lt;/ToBeSigned&gt;
    /// &lt;Certificate&gt;base64 DER&lt;/Certificate&gt;&lt;ChainCertificate&gt;…&lt;/ChainCertificate&gt;&lt;SignatureValue&gt;base64&lt;/SignatureValue&gt;&lt;/DCAsyncState&gt;.
    /// InitiateAsyncSign writes DigestAlgorithm and ToBeSigned; the signing side (TElDCStandardServer.Process)
    /// adds the certificates and SignatureValue (a PKCS#1 v1.5 signature of ToBeSigned with that digest);
    /// CompleteAsyncSign reads them.
    /// </summary>
    public class TElDCAsyncState : IDisposable
    {
        internal int DigestAlgorithm = 28932;
        internal byte[] ToBeSigned, Certificate, SignatureValue;
        internal List<byte[]> Chain = new List<byte[]>();

        public void SaveToStream(Stream Dest, TElDCXMLEncoding Encoding) => (Encoding ?? new TElDCXMLEncoding()).Write(this, Dest);
        public void LoadFromStream(Stream Source, TElDCXMLEncoding Encoding) => (Encoding ?? new TElDCXMLEncoding()).Read(this, Source);
        public void Dispose() { }
    }

    public class TElDCXMLEncoding : IDisposable
    {
        internal void Write(TElDCAsyncState s, Stream dest)
        {
            var doc = new XmlDocument();
            var root = doc.AppendChild(doc.CreateElement("DCAsyncState")) as XmlElement;
            root.SetAttribute("DigestAlgorithm", s.DigestAlgorithm.ToString());
            void Add(string n, byte[] v) { if (v != null) root.AppendChild(doc.CreateElement(n)).InnerText = Convert.ToBase64String(v); }
            Add("ToBeSigned", s.ToBeSigned); Add("Certificate", s.Certificate);
            foreach (var c in s.Chain) Add("ChainCertificate", c);
            Add("SignatureValue", s.SignatureValue);
            var w = XmlWriter.Create(dest, new XmlWriterSettings { Encoding = new UTF8Encoding(false), CloseOutput = false });
            doc.Save(w); w.Flush();
        }

        internal void Read(TElDCAsyncState s, Stream src)
        {
            var doc = new XmlDocument();
            try { doc.Load(src); }
            catch (XmlException e) { throw new SBUtils.ESecureBlackboxError("Invalid asynchronous state: " + e.Message, e); }
            var root = doc.DocumentElement;
            if (root?.Name != "DCAsyncState") throw new SBUtils.ESecureBlackboxError("Invalid asynchronous state");
            s.DigestAlgorithm = int.Parse(root.GetAttribute("DigestAlgorithm"));
            byte[] Get(string n) { var e = root[n]; return e == null ? null : Convert.FromBase64String(e.InnerText); }
            s.ToBeSigned = Get("ToBeSigned"); s.Certificate = Get("Certificate"); s.SignatureValue = Get("SignatureValue");
            s.Chain = root.GetElementsByTagName("ChainCertificate").Cast<XmlNode>().Select(n => Convert.FromBase64String(n.InnerText)).ToList();
        }

        public void Dispose() { }
    }

    /// <summary>The signing side of a split signature: signs what a request asks with the handler's certificate.</summary>
    public class TElDCStandardServer : IDisposable
    {
        readonly List<TElDCX509SignOperationHandler> handlers = new List<TElDCX509SignOperationHandler>();

        public void AddOperationHandler(TElDCX509SignOperationHandler Handler) => handlers.Add(Handler);

        /// <summary>Reads a state written by InitiateAsyncSign from Input, signs it and writes the completed state to Output.</summary>
        public void Process(Stream Input, Stream Output, TElDCXMLEncoding InputEncoding, TElDCXMLEncoding OutputEncoding)
        {
            var state = new TElDCAsyncState();
            state.LoadFromStream(Input, InputEncoding);
            if (state.ToBeSigned == null) throw new SBUtils.ESecureBlackboxError("The request carries nothing to sign");
            var storage = handlers.Select(h => h.CertStorage).FirstOrDefault(c => c != null && c.list.Any(x => x.PrivateKeyExists))
                          ?? throw new SBUtils.ESecureBlackboxError("No operation handler with a private key");
            var cert = storage.list.First(x => x.PrivateKeyExists);
            try
            {
                var s = SignerUtilities.GetSigner(Alg.SignerName(state.DigestAlgorithm, cert.PrivateKey));
                s.Init(true, cert.PrivateKey);
                s.BlockUpdate(state.ToBeSigned, 0, state.ToBeSigned.Length);
                state.SignatureValue = s.GenerateSignature();
            }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Signing failed: " + e.Message, e); }
            state.Certificate = cert.CertificateBinary;
            state.Chain = storage.list.Where(x => x != cert).Select(x => x.CertificateBinary).ToList();
            state.SaveToStream(Output, OutputEncoding);
        }

        public void Dispose() { }
    }

    public class TElDCX509SignOperationHandler : IDisposable
    {
        public TElMemoryCertStorage CertStorage { get; set; }
        public void Dispose() { }
    }
}

namespace SBDCClient { public sealed class SBDCClientInfo { } }
namespace SBDCEnc { public sealed class SBDCEncInfo { } }
namespace SBDCPKI { public sealed class SBDCPKIInfo { } }
namespace SBDCServer { public sealed class SBDCServerInfo { } }
namespace SBDCUtils { public sealed class SBDCUtilsInfo { } }
namespace SBDCXMLEnc { public sealed class SBDCXMLEncInfo { } }
