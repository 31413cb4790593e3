/*
 * Holds the outcome of a signature check: an integer result code, the signer and issuer
 * certificates, the CMS signed data, and optionally a certificate chain, OCSP response bytes and
 * an exception message. Each of the three constructors fills a different subset of fields, leaving
 * the rest null. Only the exception text can be set after construction; the other fields are read
 * through getters.
 */
using System;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.Cms;

namespace ImzaDogrulamaKutuphanesi
{
    public class SonucBilgileri
    {
        /// <summary>
        /// Stored exactly as passed; no range check is applied to the code.
        /// </summary>
        private int imzaDogrulamaSonucu;
        private X509Certificate imzaSahibiSertifika;
        private CmsSignedData imzaCMSignedData;
        private X509Certificate eshsSertifikasi;
        /// <summary>
        /// Set only by the chain constructor; null when either certificate constructor is used.
        /// </summary>
        private System.Collections.ArrayList dogrulamaZinciri;
        private String exceptionStr;
        /// <summary>
        /// Set only by the five-argument constructor; null otherwise.
        /// </summary>
        private byte[] ocspCevap;

        public SonucBilgileri(int sonuc, X509Certificate sertifika, CmsSignedData signedData, X509Certificate issuerSertifika)
        {
            imzaDogrulamaSonucu = sonuc;
            imzaSahibiSertifika = sertifika;
            imzaCMSignedData = signedData;
            eshsSertifikasi = issuerSertifika;
        }
        public SonucBilgileri(int sonuc, X509Certificate sertifika, CmsSignedData signedData, X509Certificate issuerSertifika, byte[] ocspCevap)
        {
            imzaDogrulamaSonucu = sonuc;
            imzaSahibiSertifika = sertifika;
            imzaCMSignedData = signedData;
            eshsSertifikasi = issuerSertifika;
            this.ocspCevap = ocspCevap;
        }
        /// <summary>
        /// Takes the signer from index 0 and the issuer from index 1, so a one-element chain gives
        /// a signer but leaves the issuer null, and a null or empty chain leaves both null.
        /// </summary>
        public SonucBilgileri(int sonuc, CmsSignedData signedData, System.Collections.ArrayList sertifikaZincir)
        {
            imzaDogrulamaSonucu = sonuc;
            imzaCMSignedData = signedData;
            if (sertifikaZincir != null && sertifikaZincir.Count > 0)
            {
                imzaSahibiSertifika = (X509Certificate)sertifikaZincir[0];
            }
            if (sertifikaZincir != null && sertifikaZincir.Count > 1)
            {
                eshsSertifikasi = (X509Certificate)sertifikaZincir[1];
            }
            // The list reference is stored as given, so later changes by the caller show through
            // the getter.
            dogrulamaZinciri = sertifikaZincir;
        }

        public int getImzaDogrulamaSonucu()
        {
            return imzaDogrulamaSonucu;
        }
        public X509Certificate getImzaSahibiSertifika()
        {
            return imzaSahibiSertifika;
        }
        public CmsSignedData getImzaCMSSignedData()
        {
            return imzaCMSignedData;
        }

        public X509Certificate getESHSSertifikasi()
        {
            return eshsSertifikasi;
        }

        public System.Collections.ArrayList getDogrulamaZinciri()
        {
            return dogrulamaZinciri;
        }
        /// <summary>
        /// The exception text is the only field that can change after construction.
        /// </summary>
        public void setExceptionStr(String exceptionVal)
        {
            exceptionStr = exceptionVal;
        }
        public String getExceptionStr()
        {
            return exceptionStr;
        }
        public byte[] getOcspCevap()
        {
            return ocspCevap;
        }
    }
}
