// Stand-in for the TÜBİTAK ESYA API (tr.gov.tubitak.uekae.esya.api.crypto.alg): the digest algorithms the
// e-signature program names, computed with BouncyCastle.
using Org.BouncyCastle.Security;

namespace tr.gov.tubitak.uekae.esya.api.crypto.alg
{
    public class DigestAlg
    {
        public static readonly DigestAlg SHA1 = new DigestAlg("SHA-1", "1.3.14.3.2.26");
        public static readonly DigestAlg SHA224 = new DigestAlg("SHA-224", "2.16.840.1.101.3.4.2.4");
        public static readonly DigestAlg SHA256 = new DigestAlg("SHA-256", "2.16.840.1.101.3.4.2.1");
        public static readonly DigestAlg SHA384 = new DigestAlg("SHA-384", "2.16.840.1.101.3.4.2.2");
        public static readonly DigestAlg SHA512 = new DigestAlg("SHA-512", "2.16.840.1.101.3.4.2.3");
        public static readonly DigestAlg MD5 = new DigestAlg("MD5", "1.2.840.113549.2.5");
        public static readonly DigestAlg RIPEMD160 = new DigestAlg("RIPEMD160", "1.3.36.3.2.1");

        private readonly string mName;
        private readonly string mOID;

        private DigestAlg(string aName, string aOID)
        {
            mName = aName;
            mOID = aOID;
        }

        public string getName()
        {
            return mName;
        }

        public string getOID()
        {
            return mOID;
        }

        public byte[] digest(byte[] aData)
        {
            return DigestUtilities.CalculateDigest(mName, aData);
        }

        public override string ToString()
        {
            return mName.Replace("-", "");
        }
    }
}
