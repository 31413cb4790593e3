// Stand-in for the TÜBİTAK ESYA API (tr.gov.tubitak.uekae.esya.api.asn.x509): an X.509 certificate, parsed
// with BouncyCastle.
using System;
using Org.BouncyCastle.X509;

namespace tr.gov.tubitak.uekae.esya.api.asn.x509
{
    public class ECertificate
    {
        private readonly X509Certificate mCertificate;

        public ECertificate(byte[] aEncoded)
        {
            mCertificate = new X509CertificateParser().ReadCertificate(aEncoded);
            if (mCertificate == null)
                throw new ArgumentException("Not a certificate");
        }

        internal ECertificate(X509Certificate aCertificate)
        {
            mCertificate = aCertificate;
        }

        public byte[] getEncoded()
        {
            return mCertificate.GetEncoded();
        }

        /// <summary>End of validity, in local time.</summary>
        public DateTime getNotAfter()
        {
            return mCertificate.NotAfter.ToLocalTime();
        }

        internal X509Certificate asX509Certificate()
        {
            return mCertificate;
        }
    }
}
