// Stand-in for the TÜBİTAK ESYA API (tr.gov.tubitak.uekae.esya.api.infra.*): the place of the certificate
// store file and the timestamp server settings. The account form (customer id and password) is kept, but no
// account identity is sent to the server: a local timestamp server needs none.
using System;
using System.IO;
using tr.gov.tubitak.uekae.esya.api.crypto.alg;

namespace tr.gov.tubitak.uekae.esya.api.infra.certstore
{
    public class CertStore
    {
        public string getStoreName()
        {
            return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".sertifikadeposu"), "SertifikaDeposu.svt");
        }
    }
}

namespace tr.gov.tubitak.uekae.esya.api.infra.tsclient
{
    public class TSSettings
    {
        private readonly string mHost;
        private readonly int mCustomerId;
        private readonly string mPassword;
        private readonly DigestAlg mDigestAlg;

        public TSSettings(string aHost, int aCustomerId, string aPassword, DigestAlg aDigestAlg)
        {
            mHost = aHost;
            mCustomerId = aCustomerId;
            mPassword = aPassword;
            mDigestAlg = aDigestAlg;
        }

        public TSSettings(string aHost, DigestAlg aDigestAlg) : this(aHost, -1, null, aDigestAlg)
        {
        }

        public string getHostUrl()
        {
            return mHost;
        }

        public DigestAlg getDigestAlg()
        {
            return mDigestAlg;
        }
    }
}
