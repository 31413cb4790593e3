using tr.gov.tubitak.uekae.esya.api.cmssignature.signature;
using tr.gov.tubitak.uekae.esya.api.crypto.alg;

namespace solviTra.ESignature
{
    /// <summary>
    /// Ayrık (detached) imza için içerik: imzaya yalnızca içeriğin özeti girer.
    /// </summary>
    public class Signable_Ozet : ISignable
    {
        private readonly byte[] mData;

        public Signable_Ozet(byte[] pData)
        {
            mData = pData;
        }

        public byte[] getContentData()
        {
            return mData;
        }

        public byte[] getMessageDigest(DigestAlg aDigestAlg)
        {
            return aDigestAlg.digest(mData);
        }
    }
}
