// Stand-in for SecureBlackbox (not to be had): SBX509 and SBRDN (certificates, chains, distinguished
// names), real work done by BouncyCastle.Cryptography.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using SBRDN;
using BcCert = Org.BouncyCastle.X509.X509Certificate;

namespace SBX509
{
    public enum TSBCertificateValidity { cvOk = 0, cvSelfSigned = 1, cvInvalid = 2, cvStorageError = 3, cvChainUnvalidated = 4 }

    public class TElX509Certificate
    {
        internal BcCert Cert;
        internal AsymmetricKeyParameter PrivateKey;

        internal TElX509Certificate Load(BcCert c, AsymmetricKeyParameter key = null) { Cert = c; PrivateKey = key; return this; }
        internal static TElX509Certificate From(BcCert c, AsymmetricKeyParameter key = null) => new TElX509Certificate().Load(c, key);

        BcCert C => Cert ?? throw new SBUtils.ESecureBlackboxError("No certificate loaded");

        public byte[] CertificateBinary => Cert?.GetEncoded();
        public int CertificateSize => Cert == null ? 0 : Cert.GetEncoded().Length;
        /// <summary>The Windows CERT_CONTEXT; there is none here.</summary>
        public IntPtr CertHandle => IntPtr.Zero;

        public void Clone(TElX509Certificate Dest, bool CopyPrivateKey = true) => Dest.Load(Cert, CopyPrivateKey ? PrivateKey : null);

        public TElX509CertificateExtensions Extensions => new TElX509CertificateExtensions(C);

        public byte[] GetHashSHA1() => DigestUtilities.CalculateDigest("SHA1", C.GetEncoded());

        public TElCertName IssuerName => new TElCertName(C.IssuerDN);
        public TElCertName SubjectName => new TElCertName(C.SubjectDN);
        public TElRelativeDistinguishedName IssuerRDN => TElRelativeDistinguishedName.From(C.IssuerDN);
        public TElRelativeDistinguishedName SubjectRDN => TElRelativeDistinguishedName.From(C.SubjectDN);

        /// <summary>Loads a DER or PEM certificate.</summary>
        public void LoadFromBuffer(byte[] Data)
        {
            try
            {
                var c = new X509CertificateParser().ReadCertificate(Data);
                if (c == null) throw new SBUtils.ESecureBlackboxError("No certificate in buffer");
                Load(c);
            }
            catch (SBUtils.ESecureBlackboxError) { throw; }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Invalid certificate: " + e.Message, e); }
        }

        /// <summary>Loads a PKCS#12 file (with its private key) or a DER/PEM certificate file. 0 means success.</summary>
        public int LoadFromFileAuto(string Path, string Password)
        {
            byte[] data = File.ReadAllBytes(Path);
            try { LoadFromPfx(data, Password); }
            catch (Exception) { LoadFromBuffer(data); }
            // Every failure leaves this method as an exception: File.ReadAllBytes throws on a
            // missing file, and LoadFromBuffer throws ESecureBlackboxError once the PKCS#12
            // attempt has failed. So this stub never returns anything but 0, unlike
            // SecureBlackbox, whose LoadFromFileAuto reports failure through a nonzero result.
            return 0;
        }

        internal void LoadFromPfx(byte[] data, string password)
        {
            var store = new Pkcs12StoreBuilder().Build();
            store.Load(new MemoryStream(data), (password ?? "").ToCharArray());
            string alias = store.Aliases.FirstOrDefault(store.IsKeyEntry) ?? store.Aliases.First(a => store.GetCertificate(a) != null);
            Load(store.GetCertificate(alias).Certificate, store.IsKeyEntry(alias) ? store.GetKey(alias).Key : null);
        }

        /// <summary>The certificate and its private key as PKCS#12 with an empty password.</summary>
        internal byte[] SaveToPfx()
        {
            var store = new Pkcs12StoreBuilder().Build();
            store.SetKeyEntry(SBUtils.__Global.DigestToStr160(GetHashSHA1()), new AsymmetricKeyEntry(PrivateKey), new[] { new X509CertificateEntry(C) });
            var ms = new MemoryStream();
            store.Save(ms, new char[0], new SecureRandom());
            return ms.ToArray();
        }

        public bool PrivateKeyExists => PrivateKey != null;

        public bool SelfSigned
        {
            get
            {
                if (!C.IssuerDN.Equivalent(C.SubjectDN)) return false;
                try { C.Verify(C.GetPublicKey()); return true; } catch (Exception) { return false; }
            }
        }

        public byte[] SerialNumber => C.SerialNumber.ToByteArrayUnsigned();
        public DateTime ValidFrom => DateTime.SpecifyKind(C.NotBefore.ToUniversalTime(), DateTimeKind.Utc);
        public DateTime ValidTo => DateTime.SpecifyKind(C.NotAfter.ToUniversalTime(), DateTimeKind.Utc);
    }

    public class TElCertName
    {
        readonly X509Name name;
        internal TElCertName(X509Name n) { name = n; }
        public string CommonName => name.GetValueList(X509Name.CN).FirstOrDefault() ?? "";
    }

    public class TElX509CertificateChain
    {
        readonly List<TElX509Certificate> list = new List<TElX509Certificate>();

        /// <summary>Appends Cert; False when it does not follow the last certificate (its subject is not that one's issuer).</summary>
        public bool Add(TElX509Certificate Cert)
        {
            if (Cert == null || Cert.Cert == null) return false;
            if (list.Count > 0 && !list[list.Count - 1].Cert.IssuerDN.Equivalent(Cert.Cert.SubjectDN)) return false;
            list.Add(Cert);
            return true;
        }

        public IndexedList<TElX509Certificate> Certificates => new IndexedList<TElX509Certificate>(i => list[i], () => list.Count);
        public int Count => list.Count;
        public bool Complete => list.Count > 0 && list[list.Count - 1].SelfSigned;
    }

    /// <summary>Read-only indexed view used for the indexed properties the code reads as X(i).</summary>
    public class IndexedList<T>
    {
        readonly Func<int, T> get; readonly Func<int> count; readonly Action<int, T> set;
        internal IndexedList(Func<int, T> g, Func<int> c, Action<int, T> s = null) { get = g; count = c; set = s; }
        public T this[int i]
        {
            get => get(i);
            set { if (set == null) throw new SBUtils.ESecureBlackboxError("Read-only list"); set(i, value); }
        }
        public int Count => count();
    }

    public class TElX509CertificateExtensions
    {
        readonly BcCert c;
        internal TElX509CertificateExtensions(BcCert cert) { c = cert; }

        Asn1Object Ext(DerObjectIdentifier oid)
        {
            var v = c.GetExtensionValue(oid);
            return v == null ? null : Asn1Object.FromByteArray(v.GetOctets());
        }

        public TElKeyUsageExtension KeyUsage => new TElKeyUsageExtension(c.GetKeyUsage());
        public TElExtendedKeyUsageExtension ExtendedKeyUsage => new TElExtendedKeyUsageExtension(c.GetExtendedKeyUsage()?.Select(o => o.Id).ToList() ?? new List<string>());
        public TElAlternativeNameExtension SubjectAlternativeName
        {
            get { var o = Ext(X509Extensions.SubjectAlternativeName); return new TElAlternativeNameExtension(new TElGeneralNames(o == null ? null : GeneralNames.GetInstance(o))); }
        }
        public TElBasicConstraintsExtension BasicConstraints => new TElBasicConstraintsExtension(c.GetBasicConstraints() >= 0);
        public TElAuthorityKeyIdentifierExtension AuthorityKeyIdentifier
        {
            get { var o = Ext(X509Extensions.AuthorityKeyIdentifier); return new TElAuthorityKeyIdentifierExtension(o == null ? new byte[0] : Org.BouncyCastle.Asn1.X509.AuthorityKeyIdentifier.GetInstance(o).KeyIdentifier?.GetOctets() ?? new byte[0]); }
        }
        public TElSubjectKeyIdentifierExtension SubjectKeyIdentifier
        {
            get { var o = Ext(X509Extensions.SubjectKeyIdentifier); return new TElSubjectKeyIdentifierExtension(o == null ? new byte[0] : Asn1OctetString.GetInstance(o).GetOctets()); }
        }
        public TElCRLDistributionPointsExtension CRLDistributionPoints
        {
            get
            {
                var o = Ext(X509Extensions.CrlDistributionPoints);
                var pts = o == null ? new DistributionPoint[0] : CrlDistPoint.GetInstance(o).GetDistributionPoints();
                return new TElCRLDistributionPointsExtension(pts.Select(p => new TElDistributionPoint(
                    p.DistributionPointName != null && p.DistributionPointName.Type == DistributionPointName.FullName ? GeneralNames.GetInstance(p.DistributionPointName.Name) : null)).ToList());
            }
        }
        public TElAuthorityInformationAccessExtension AuthorityInformationAccess
        {
            get
            {
                var o = Ext(X509Extensions.AuthorityInfoAccess);
                var ads = o == null ? new AccessDescription[0] : Org.BouncyCastle.Asn1.X509.AuthorityInformationAccess.GetInstance(o).GetAccessDescriptions();
                return new TElAuthorityInformationAccessExtension(ads.Select(a => new TElAccessDescription(a)).ToList());
            }
        }
        public TElCertificatePoliciesExtension CertificatePolicies
        {
            get
            {
                var o = Ext(X509Extensions.CertificatePolicies);
                var pis = o == null ? new PolicyInformation[0] : Org.BouncyCastle.Asn1.X509.CertificatePolicies.GetInstance(o).GetPolicyInformation();
                return new TElCertificatePoliciesExtension(pis.Select(p => new TElSinglePolicyInformation(SecureBlackbox.Der.Contents(p.PolicyIdentifier.GetEncoded()))).ToList());
            }
        }
    }

    public class TElKeyUsageExtension
    {
        readonly bool[] k;
        internal TElKeyUsageExtension(bool[] ku) { k = ku ?? new bool[9]; }
        bool B(int i) => i < k.Length && k[i];
        public bool DigitalSignature => B(0);
        public bool NonRepudiation => B(1);
        public bool KeyEncipherment => B(2);
        public bool DataEncipherment => B(3);
        public bool KeyAgreement => B(4);
        public bool KeyCertSign => B(5);
        public bool CRLSign => B(6);
        public bool EncipherOnly => B(7);
        public bool DecipherOnly => B(8);
    }

    public class TElExtendedKeyUsageExtension
    {
        readonly IList<string> oids;
        internal TElExtendedKeyUsageExtension(IList<string> o) { oids = o; }
        public bool ServerAuthentication => oids.Contains("1.3.6.1.5.5.7.3.1");
        public bool ClientAuthentication => oids.Contains("1.3.6.1.5.5.7.3.2");
        public bool CodeSigning => oids.Contains("1.3.6.1.5.5.7.3.3");
        public bool EmailProtection => oids.Contains("1.3.6.1.5.5.7.3.4");
        public bool TimeStamping => oids.Contains("1.3.6.1.5.5.7.3.8");
        public bool OCSPSigning => oids.Contains("1.3.6.1.5.5.7.3.9");
    }

    public class TElAlternativeNameExtension
    {
        internal TElAlternativeNameExtension(TElGeneralNames n) { Content = n; }
        public TElGeneralNames Content { get; }
    }

    public class TElBasicConstraintsExtension
    {
        internal TElBasicConstraintsExtension(bool ca) { CA = ca; }
        public bool CA { get; }
    }

    public class TElAuthorityKeyIdentifierExtension
    {
        internal TElAuthorityKeyIdentifierExtension(byte[] k) { KeyIdentifier = k; }
        public byte[] KeyIdentifier { get; }
    }

    public class TElSubjectKeyIdentifierExtension
    {
        internal TElSubjectKeyIdentifierExtension(byte[] v) { Value = v; }
        public byte[] Value { get; }
    }

    public class TElCRLDistributionPointsExtension
    {
        readonly IList<TElDistributionPoint> pts;
        internal TElCRLDistributionPointsExtension(IList<TElDistributionPoint> p) { pts = p; }
        public int Count => pts.Count;
        public IndexedList<TElDistributionPoint> DistributionPoints => new IndexedList<TElDistributionPoint>(i => pts[i], () => pts.Count);
    }

    public class TElDistributionPoint
    {
        internal TElDistributionPoint(GeneralNames n) { Name = new TElGeneralNames(n); }
        public TElGeneralNames Name { get; }
    }

    public class TElAuthorityInformationAccessExtension
    {
        readonly IList<TElAccessDescription> ads;
        internal TElAuthorityInformationAccessExtension(IList<TElAccessDescription> a) { ads = a; }
        public int Count => ads.Count;
        public IndexedList<TElAccessDescription> AccessDescriptions => new IndexedList<TElAccessDescription>(i => ads[i], () => ads.Count);
    }

    public class TElAccessDescription
    {
        internal TElAccessDescription(AccessDescription a)
        {
            AccessMethod = SecureBlackbox.Der.Contents(a.AccessMethod.GetEncoded());
            AccessLocation = new TElGeneralName(a.AccessLocation);
        }
        public byte[] AccessMethod { get; }
        public TElGeneralName AccessLocation { get; }
    }

    public class TElCertificatePoliciesExtension
    {
        readonly IList<TElSinglePolicyInformation> pis;
        internal TElCertificatePoliciesExtension(IList<TElSinglePolicyInformation> p) { pis = p; }
        public int Count => pis.Count;
        public IndexedList<TElSinglePolicyInformation> PolicyInformation => new IndexedList<TElSinglePolicyInformation>(i => pis[i], () => pis.Count);
    }

    public class TElSinglePolicyInformation
    {
        internal TElSinglePolicyInformation(byte[] oid) { PolicyIdentifier = oid; }
        public byte[] PolicyIdentifier { get; }
    }

    public class TElGeneralNames
    {
        readonly GeneralName[] names;
        internal TElGeneralNames(GeneralNames n) { names = n?.GetNames() ?? new GeneralName[0]; }
        public int Count => names.Length;
        public IndexedList<TElGeneralName> Names => new IndexedList<TElGeneralName>(i => new TElGeneralName(names[i]), () => names.Length);
    }

    public class TElGeneralName
    {
        readonly GeneralName g;
        internal TElGeneralName(GeneralName n) { g = n; }
        public string RFC822Name => g.TagNo == GeneralName.Rfc822Name ? ((IAsn1String)g.Name).GetString() : "";
        public string UniformResourceIdentifier => g.TagNo == GeneralName.UniformResourceIdentifier ? ((IAsn1String)g.Name).GetString() : null;
        public TElOtherName OtherName => g.TagNo == GeneralName.OtherName ? new TElOtherName(Asn1Sequence.GetInstance(g.Name)) : new TElOtherName(null);
    }

    /// <summary>otherName: OID is the type-id's content octets, Value the DER of the value inside [0].</summary>
    public class TElOtherName
    {
        internal TElOtherName(Asn1Sequence s)
        {
            if (s == null) { OID = new byte[0]; Value = new byte[0]; return; }
            OID = SecureBlackbox.Der.Contents(s[0].GetEncoded());
            Value = Asn1TaggedObject.GetInstance(s[1]).GetExplicitBaseObject().GetEncoded();
        }
        public byte[] OID { get; }
        public byte[] Value { get; }
    }
}

namespace SBRDN
{
    public class TElRelativeDistinguishedName
    {
        internal readonly List<byte[]> oids = new List<byte[]>();
        internal readonly List<byte[]> values = new List<byte[]>();

        internal static TElRelativeDistinguishedName From(X509Name n)
        {
            var r = new TElRelativeDistinguishedName();
            var ol = n.GetOidList(); var vl = n.GetValueList();
            for (int i = 0; i < ol.Count; i++) { r.oids.Add(SecureBlackbox.Der.Contents(ol[i].GetEncoded())); r.values.Add(Encoding.UTF8.GetBytes(vl[i])); }
            return r;
        }

        internal X509Name ToX509Name()
        {
            var ol = new List<DerObjectIdentifier>(); var vl = new List<string>();
            for (int i = 0; i < oids.Count; i++) { ol.Add(DerObjectIdentifier.FromContents(oids[i])); vl.Add(Encoding.UTF8.GetString(values[i])); }
            return new X509Name(ol, vl);
        }

        public int Count => oids.Count;
        public SBX509.IndexedList<byte[]> OIDs => new SBX509.IndexedList<byte[]>(i => oids[i], () => oids.Count);
        public SBX509.IndexedList<byte[]> Values => new SBX509.IndexedList<byte[]>(i => values[i], () => values.Count);

        public void Assign(TElRelativeDistinguishedName Source)
        {
            oids.Clear(); values.Clear();
            if (Source == null) return;
            oids.AddRange(Source.oids); values.AddRange(Source.values);
        }
    }

    public class TElRDNConverter
    {
        public string Separator { get; set; } = "/";

        /// <summary>Parses "CN=..,O=..,C=.." (components split on Separator) into RDN.</summary>
        public bool LoadFromDNString(TElRelativeDistinguishedName RDN, string DN, bool LiberalMode)
        {
            X509Name n;
            try { n = new X509Name(string.Join(",", DN.Split(new[] { Separator }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()))); }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Invalid DN: " + DN, e); }
            RDN.Assign(TElRelativeDistinguishedName.From(n));
            return true;
        }
    }
}
