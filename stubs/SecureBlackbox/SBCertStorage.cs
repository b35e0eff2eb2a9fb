// Stand-in for SecureBlackbox (not to be had): SBCustomCertStorage and SBWinCertStorage (certificate
// lists, lookup, and a folder-based stand-in for the Windows certificate store), real work done by
// BouncyCastle.Cryptography.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using SBRDN;
using SBX509;

namespace SBCustomCertStorage
{
    [Flags]
    public enum TSBLookupOption { loExactMatch = 1, loMatchAll = 2, loUseAuthorityKeyIdentifierExt = 4, loCheckValidityPeriod = 8, loCheckValidationTime = 16 }

    [Flags]
    public enum TSBLookupCriteria { crIssuer = 1, crSubject = 2, crSerialNumber = 4, crSubjectKeyIdentifier = 8 }

    [StandardModule]
    public static class __Global
    {
        public const TSBLookupCriteria SB_CERT_CRITERIA_ISSUER_NAME_AND_SERIAL_NUMBER_OR_SUBJECT_KEY_IDENTIFIER =
            TSBLookupCriteria.crIssuer | TSBLookupCriteria.crSerialNumber | TSBLookupCriteria.crSubjectKeyIdentifier;
    }

    public class TElCertificateLookup : IDisposable
    {
        public byte[] SerialNumber { get; set; }
        public TElRelativeDistinguishedName IssuerRDN { get; } = new TElRelativeDistinguishedName();
        public byte[] SubjectKeyIdentifier { get; set; }
        public TSBLookupOption Options { get; set; }
        public TSBLookupCriteria Criteria { get; set; }
        public void Dispose() { }

        bool IssuerAndSerial(TElX509Certificate c) =>
            SerialNumber != null && IssuerRDN.Count > 0 &&
            new BigInteger(1, SerialNumber).Equals(c.Cert.SerialNumber) && IssuerRDN.ToX509Name().Equivalent(c.Cert.IssuerDN);

        bool Ski(TElX509Certificate c) =>
            SubjectKeyIdentifier != null && SubjectKeyIdentifier.Length > 0 && SubjectKeyIdentifier.SequenceEqual(c.Extensions.SubjectKeyIdentifier.Value);

        internal bool Matches(TElX509Certificate c)
        {
            if (c?.Cert == null) return false;
            // Both time options test the certificate against the current time only, since this
            // stub keeps no separate validation time.
            if ((Options & (TSBLookupOption.loCheckValidityPeriod | TSBLookupOption.loCheckValidationTime)) != 0 && !c.Cert.IsValidNow) return false;
            bool byName = (Criteria & (TSBLookupCriteria.crIssuer | TSBLookupCriteria.crSerialNumber)) != 0;
            bool bySki = (Criteria & TSBLookupCriteria.crSubjectKeyIdentifier) != 0;
            // Criteria flags only choose between two tests here: crIssuer or crSerialNumber
            // demands both a matching issuer name and serial number, while crSubject,
            // loExactMatch, loMatchAll and loUseAuthorityKeyIdentifierExt have no effect in this
            // stub, unlike the library, whose lookup also searches by subject.
            return (byName && IssuerAndSerial(c)) || (bySki && Ski(c));
        }
    }

    public class TElCustomCertStorage : IDisposable
    {
        internal readonly List<TElX509Certificate> list = new List<TElX509Certificate>();

        public int Count => list.Count;
        public IndexedList<TElX509Certificate> Certificates => new IndexedList<TElX509Certificate>(i => list[i], () => list.Count);

        /// <summary>Index of the first certificate that Lookup matches, or -1.</summary>
        public int FindFirst(TElCertificateLookup Lookup) => list.FindIndex(Lookup.Matches);

        /// <summary>Adds a copy of Cert (with its private key when CopyPrivateKey) unless the same certificate is already held.</summary>
        public virtual int Add(TElX509Certificate Cert, bool CopyPrivateKey)
        {
            int i = list.FindIndex(c => c.Cert.Equals(Cert.Cert));
            if (i >= 0) return i;
            var copy = new TElX509Certificate();
            Cert.Clone(copy, CopyPrivateKey);
            list.Add(copy);
            return list.Count - 1;
        }

        public void Clear() => list.Clear();
        public void Dispose() { }
    }

    public class TElMemoryCertStorage : TElCustomCertStorage { }
}

namespace SBWinCertStorage
{
    /// <summary>
    /// Stands in for a Windows system store: the folder $DESKSIGNER_CERTSTORE/&lt;store name&gt;
    /// (default root ~/.desksigner/certstore). Certificates with private keys are &lt;thumbprint&gt;.pfx
    /// files with an empty password, the others &lt;thumbprint&gt;.cer (DER).
    /// </summary>
    public class TElWinCertStorage : SBCustomCertStorage.TElCustomCertStorage
    {
        public static string RootFolder
        {
            get
            {
                string r = Environment.GetEnvironmentVariable("DESKSIGNER_CERTSTORE");
                if (string.IsNullOrEmpty(r)) r = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".desksigner", "certstore");
                return r;
            }
        }

        /// <summary>Names of the opened stores ("MY", "AddressBook", …); Add loads that folder's certificates.</summary>
        public TElStoreNames SystemStores { get; }

        public TElWinCertStorage() { SystemStores = new TElStoreNames(this); }

        internal void Load(string name)
        {
            string dir = Path.Combine(RootFolder, name);
            if (!Directory.Exists(dir)) return;
            foreach (string f in Directory.GetFiles(dir).OrderBy(f => f, StringComparer.Ordinal))
            {
                var c = new TElX509Certificate();
                try
                {
                    if (f.EndsWith(".pfx", StringComparison.OrdinalIgnoreCase)) c.LoadFromPfx(File.ReadAllBytes(f), "");
                    else if (f.EndsWith(".cer", StringComparison.OrdinalIgnoreCase)) c.LoadFromBuffer(File.ReadAllBytes(f));
                    else continue;
                }
                catch (Exception) { continue; }
                list.Add(c);
            }
        }

        /// <summary>Adds Cert to the open store and writes its file there.</summary>
        public override int Add(TElX509Certificate Cert, bool CopyPrivateKey)
        {
            if (SystemStores.Count == 0) throw new SBUtils.ESecureBlackboxError("No store open");
            string dir = Path.Combine(RootFolder, SystemStores[0]);
            Directory.CreateDirectory(dir);
            string thumb = SBUtils.__Global.DigestToStr160(Cert.GetHashSHA1());
            if (CopyPrivateKey && Cert.PrivateKey != null) File.WriteAllBytes(Path.Combine(dir, thumb + ".pfx"), Cert.SaveToPfx());
            else File.WriteAllBytes(Path.Combine(dir, thumb + ".cer"), Cert.CertificateBinary);
            return base.Add(Cert, CopyPrivateKey);
        }
    }

    public class TElStoreNames
    {
        readonly TElWinCertStorage owner;
        readonly List<string> names = new List<string>();
        internal TElStoreNames(TElWinCertStorage o) { owner = o; }

        public int Add(string Name) { names.Add(Name); owner.Load(Name); return names.Count - 1; }
        public int Count => names.Count;
        public string this[int i] => names[i];
    }
}
