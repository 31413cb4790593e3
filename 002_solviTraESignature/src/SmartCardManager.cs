using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.common.crypto;
using SmartCard;

namespace solviTra.ESignature
{
    /// <summary>
    /// Kart okuyucularını listeler, seçilen karttaki sertifikaları okur, PIN ile oturum açar ve imzacıyı verir.
    /// </summary>
    public class SmartCardManager
    {
        /// <summary>
        /// Nitelikli sertifika beyanları (QCStatements) uzantısı
        /// </summary>
        private const string QC_STATEMENTS_OID = "1.3.6.1.5.5.7.1.3";

        /// <summary>
        /// Mali mühür sertifika politikası
        /// </summary>
        private const string FINANCIAL_SEAL_POLICY_OID = "2.16.792.1.2.1.1.5.7.50.1";

        private static SmartCardManager mInstance;
        private static int mIndex = -1;

        private readonly CardSession mSession;

        private SmartCardManager(int pindex)
        {
            string[] terminals = GetTerminalList();
            // A reader index that is no longer listed means the card has been taken out.
            if (pindex < 0 || pindex >= terminals.Length)
                throw new Exception("CKR_DEVICE_REMOVED");
            mSession = CardTerminals.Open(terminals[pindex]);
        }

        /// <summary>
        /// pindex : okuyucu sırası; pChangeDevice true ise kart oturumu yeniden açılır
        /// </summary>
        public static SmartCardManager getInstance(int pindex, bool pChangeDevice)
        {
            if (mInstance == null || pChangeDevice || mIndex != pindex)
            {
                mInstance = new SmartCardManager(pindex);
                mIndex = pindex;
            }
            return mInstance;
        }

        public static string[] GetTerminalList()
        {
            return CardTerminals.GetTerminals();
        }

        public List<byte[]> GetAllCerts()
        {
            return mSession.GetCertificates();
        }

        /// <summary>
        /// pCheckIsQualified: the certificate kind the form lists (qualified, or financial seal when
        /// PARAM_ISFINANCIALSEAL is not "false"); pCheckBeingNonQualified: only non-qualified certificates.
        /// </summary>
        public ECertificate getSignatureCertificate(bool pCheckIsQualified, bool pCheckBeingNonQualified)
        {
            List<byte[]> rawCertList = GetAllCerts();
            List<X509Certificate2> certs;
            if (pCheckIsQualified)
                certs = TELRATECUtilities.PARAM_ISFINANCIALSEAL.Trim().ToLower() == "false" ? GetQualifiedCertificates(rawCertList) : GetFinancialSealCertificates(rawCertList);
            else
                certs = rawCertList.Select(c => new X509Certificate2(c)).Where(c => !pCheckBeingNonQualified || c.Extensions[QC_STATEMENTS_OID] == null).ToList();
            if (certs.Count == 0)
                throw new Exception("Kartta imza sertifikası bulunamadı.");
            return new ECertificate(certs[0].RawData);
        }

        /// <summary>
        /// Karta PIN ile giriş yapar; yanlış PIN'de kart "Hatalı PIN." hatası verir.
        /// </summary>
        public BaseSigner getSigner(string pPassword, ECertificate pCertificate)
        {
            mSession.Login(pPassword);
            return new CardSigner(mSession);
        }

        public void logout()
        {
            mSession.Logout();
        }

        public static List<X509Certificate2> GetQualifiedCertificates(List<byte[]> pRawCertList)
        {
            return pRawCertList.Select(c => new X509Certificate2(c)).Where(c => c.Extensions[QC_STATEMENTS_OID] != null).ToList();
        }

        public static List<X509Certificate2> GetFinancialSealCertificates(List<byte[]> pRawCertList)
        {
            return pRawCertList.Select(c => new X509Certificate2(c)).Where(HasFinancialSealPolicy).ToList();
        }

        private static bool HasFinancialSealPolicy(X509Certificate2 pCertificate)
        {
            System.Security.Cryptography.X509Certificates.X509Extension policies = pCertificate.Extensions[X509Extensions.CertificatePolicies.Id];
            if (policies == null)
                return false;
            return CertificatePolicies.GetInstance(Asn1Object.FromByteArray(policies.RawData)).GetPolicyInformation()
                .Any(p => p.PolicyIdentifier.Id == FINANCIAL_SEAL_POLICY_OID);
        }

        /// <summary>
        /// Kartın anahtarıyla imzalayan imzacı
        /// </summary>
        private class CardSigner : BaseSigner
        {
            private readonly CardSession mSession;

            public CardSigner(CardSession pSession)
            {
                mSession = pSession;
            }

            public byte[] sign(byte[] aData)
            {
                return mSession.Sign(aData);
            }
        }
    }
}
