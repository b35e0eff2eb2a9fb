// Stand-in for SecureBlackbox (not to be had): SBUtils, SBConstants, SBStrUtils, SBASN1, SBASN1Tree,
// SBHashFunction and the namespaces 001 only imports; real work done by BouncyCastle.Cryptography.
using System;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace SBUtils
{
    public class ESecureBlackboxError : Exception
    {
        public ESecureBlackboxError(string message) : base(message) { }
        public ESecureBlackboxError(string message, Exception inner) : base(message, inner) { }
    }

    [StandardModule]
    public static class __Global
    {
        internal static string LicenseKey;
        /// <summary>
        /// The key is only stored and is never checked, so any string is accepted. SecureBlackbox
        /// checks the key it is given.
        /// </summary>
        public static void SetLicenseKey(string Key) { LicenseKey = Key; }

        public static string BinaryToString(byte[] Data) => Data == null ? "" : BitConverter.ToString(Data).Replace("-", "");

        public static void StringToBinary(string Hex, byte[] Buffer, int Size)
        {
            byte[] b = Org.BouncyCastle.Utilities.Encoders.Hex.Decode(Hex);
            Array.Copy(b, Buffer, Math.Min(Math.Min(b.Length, Size), Buffer.Length));
        }

        public static string StringOfBytes(byte[] Data) => Data == null ? "" : Encoding.GetEncoding(28591).GetString(Data);
        public static byte[] BytesOfString(string S) => S == null ? new byte[0] : Encoding.GetEncoding(28591).GetBytes(S);

        public static string DigestToStr160(byte[] Digest, bool LowerCase = false)
        {
            string s = BinaryToString(Digest);
            return LowerCase ? s.ToLowerInvariant() : s;
        }

        public static readonly byte[] SB_CERT_OID_COUNTRY = SBStrUtils.__Global.StrToOID("2.5.4.6");
        public static readonly byte[] SB_CERT_OID_STATE_OR_PROVINCE = SBStrUtils.__Global.StrToOID("2.5.4.8");
        public static readonly byte[] SB_CERT_OID_LOCALITY = SBStrUtils.__Global.StrToOID("2.5.4.7");
        public static readonly byte[] SB_CERT_OID_ORGANIZATION = SBStrUtils.__Global.StrToOID("2.5.4.10");
        public static readonly byte[] SB_CERT_OID_ORGANIZATION_UNIT = SBStrUtils.__Global.StrToOID("2.5.4.11");
        public static readonly byte[] SB_CERT_OID_COMMON_NAME = SBStrUtils.__Global.StrToOID("2.5.4.3");
        public static readonly byte[] SB_CERT_OID_NAME = SBStrUtils.__Global.StrToOID("2.5.4.41");
        public static readonly byte[] SB_CERT_OID_GIVEN_NAME = SBStrUtils.__Global.StrToOID("2.5.4.42");
        public static readonly byte[] SB_CERT_OID_SURNAME = SBStrUtils.__Global.StrToOID("2.5.4.4");
        public static readonly byte[] SB_CERT_OID_INITIALS = SBStrUtils.__Global.StrToOID("2.5.4.43");
        public static readonly byte[] SB_CERT_OID_TITLE = SBStrUtils.__Global.StrToOID("2.5.4.12");
        public static readonly byte[] SB_CERT_OID_EMAIL = SBStrUtils.__Global.StrToOID("1.2.840.113549.1.9.1");
        public static readonly byte[] SB_CERT_OID_SERIAL_NUMBER = SBStrUtils.__Global.StrToOID("2.5.4.5");

        public const int SB_CERT_ALGORITHM_SHA1_RSA_ENCRYPTION = 0x2A01;
        public const int SB_CERT_ALGORITHM_SHA224_RSA_ENCRYPTION = 0x2A02;
        public const int SB_CERT_ALGORITHM_SHA256_RSA_ENCRYPTION = 0x2A03;
        public const int SB_CERT_ALGORITHM_SHA384_RSA_ENCRYPTION = 0x2A04;
        public const int SB_CERT_ALGORITHM_SHA512_RSA_ENCRYPTION = 0x2A05;
    }
}

namespace SBConstants
{
    [StandardModule]
    public static class __Global
    {
        public const int SB_ALGORITHM_DGST_SHA1 = 28929;
        public const int SB_ALGORITHM_DGST_SHA256 = 28932;
        public const int SB_ALGORITHM_DGST_SHA384 = 28933;
        public const int SB_ALGORITHM_DGST_SHA512 = 28934;
        public const int SB_ALGORITHM_DGST_SHA224 = 28935;

        public static int GetHashAlgorithmByOID(byte[] OID) => SecureBlackbox.Alg.ByOid(SBStrUtils.__Global.OIDToStr(OID));

        public static string GetAlgorithmNameByAlgorithm(int Alg) => SecureBlackbox.Alg.Name(Alg);
    }
}

namespace SBStrUtils
{
    [StandardModule]
    public static class __Global
    {
        /// <summary>Dotted text to the content octets of a DER OBJECT IDENTIFIER.</summary>
        public static byte[] StrToOID(string S)
        {
            try { return SecureBlackbox.Der.Contents(new DerObjectIdentifier(S.Trim()).GetEncoded()); }
            catch (Exception e) { throw new SBUtils.ESecureBlackboxError("Invalid OID: " + S, e); }
        }

        public static string OIDToStr(byte[] OID)
        {
            if (OID == null || OID.Length == 0) return "";
            return DerObjectIdentifier.FromContents(OID).Id;
        }
    }
}

namespace SBASN1
{
    [StandardModule]
    public static class __Global
    {
        public static byte[] WriteOctetString(byte[] Data) => new DerOctetString(Data ?? new byte[0]).GetEncoded();
    }
}

namespace SBASN1Tree
{
    [StandardModule]
    public static class __Global
    {
        /// <summary>Content octets of the DER primitive in Data; Tag receives its tag.</summary>
        public static byte[] ASN1ReadSimpleValue(byte[] Data, ref int Tag)
        {
            Tag = Data[0];
            return SecureBlackbox.Der.Contents(Data);
        }
    }
}

namespace SBHashFunction
{
    public class TElHashFunction
    {
        public static byte[] Hash(int Algorithm, byte[] Data) => SecureBlackbox.Alg.Hash(Algorithm, Data);
    }
}

namespace SecureBlackbox
{
    /// <summary>Only here so that "Imports SecureBlackbox" has a namespace to find.</summary>
    public sealed class SecureBlackboxInfo { public const string Name = "SecureBlackbox stand-in"; }

    internal static class Der
    {
        static int HeaderLength(byte[] d, out int len)
        {
            int p = 1;
            if ((d[0] & 0x1F) == 0x1F) while ((d[p++] & 0x80) != 0) { }
            int l = d[p++];
            if ((l & 0x80) != 0) { int n = l & 0x7F; l = 0; for (int i = 0; i < n; i++) l = (l << 8) | d[p++]; }
            len = l;
            return p;
        }

        public static byte[] Contents(byte[] d)
        {
            int p = HeaderLength(d, out int len);
            byte[] r = new byte[len];
            Array.Copy(d, p, r, 0, len);
            return r;
        }
    }

    /// <summary>The digest ids 001 uses (28929 SHA-1, 28932 SHA-256, 28933 SHA-384, 28934 SHA-512, 28935 SHA-224).</summary>
    internal static class Alg
    {
        static readonly (int id, string oid, string name)[] Table =
        {
            (28929, "1.3.14.3.2.26", "SHA1"),
            (28932, "2.16.840.1.101.3.4.2.1", "SHA256"),
            (28933, "2.16.840.1.101.3.4.2.2", "SHA384"),
            (28934, "2.16.840.1.101.3.4.2.3", "SHA512"),
            (28935, "2.16.840.1.101.3.4.2.4", "SHA224"),
        };

        public static int ByOid(string oid)
        {
            foreach (var t in Table) if (t.oid == oid) return t.id;
            throw new SBUtils.ESecureBlackboxError("Unsupported hash algorithm OID " + oid);
        }

        public static string Oid(int id)
        {
            foreach (var t in Table) if (t.id == id) return t.oid;
            throw new SBUtils.ESecureBlackboxError("Unsupported hash algorithm " + id);
        }

        public static string DigestName(int id)
        {
            foreach (var t in Table) if (t.id == id) return t.name;
            throw new SBUtils.ESecureBlackboxError("Unsupported hash algorithm " + id);
        }

        public static string Name(int id)
        {
            foreach (var t in Table) if (t.id == id) return t.name.Replace("SHA", "SHA-").Replace("SHA-1", "SHA1");
            return "Unknown";
        }

        public static byte[] Hash(int id, byte[] data) => DigestUtilities.CalculateDigest(DigestName(id), data);

        /// <summary>BouncyCastle's name of the signature algorithm for this digest and key (RSA or ECDSA).</summary>
        public static string SignerName(int id, AsymmetricKeyParameter key) => DigestName(id) + (key is ECKeyParameters ? "withECDSA" : "withRSA");
    }
}

namespace SBRadUtils { public sealed class SBRadUtilsInfo { } }
namespace SBBinStorage { public sealed class SBBinStorageInfo { } }
namespace SBPKCS9 { public sealed class SBPKCS9Info { } }
namespace SBCryptoProv { public sealed class SBCryptoProvInfo { } }
namespace SBRandom { public sealed class SBRandomInfo { } }
namespace SBMath { public sealed class SBMathInfo { } }
namespace SBPublicKeyCrypto { public sealed class SBPublicKeyCryptoInfo { } }
namespace SBCertValidator { public sealed class SBCertValidatorInfo { } }
namespace SBHTTPServer { public sealed class SBHTTPServerInfo { } }
namespace SBCMSUtils { public sealed class SBCMSUtilsInfo { } }
namespace SBPDFSig { public sealed class SBPDFSigInfo { } }
namespace SBPKCS7 { public sealed class SBPKCS7Info { } }
namespace SBMessages { public sealed class SBMessagesInfo { } }
namespace SBTSPCommon { public sealed class SBTSPCommonInfo { } }
