// Stand-in for the TÜBİTAK ESYA API (tr.gov.tubitak.uekae.esya.api.common.*): the card signer interface, the
// message locale and the licence gate. No ESYA licence can be had or made here, so LicenseUtil refuses every
// licence it is given, as the API does for a licence it cannot verify.
using System;
using System.Globalization;
using System.IO;

namespace tr.gov.tubitak.uekae.esya.api.common.crypto
{
    /// <summary>A signing key held by a device: sign gives the SHA256withRSA (PKCS#1 v1.5) signature of aData.</summary>
    public interface BaseSigner
    {
        byte[] sign(byte[] aData);
    }
}

namespace tr.gov.tubitak.uekae.esya.api.common.bundle
{
    public static class I18nSettings
    {
        private static CultureInfo mLocale = new CultureInfo("tr-TR");

        public static void setLocale(CultureInfo aLocale)
        {
            if (aLocale != null)
                mLocale = aLocale;
        }

        /// <summary>The Turkish text under a Turkish locale, the English one otherwise.</summary>
        internal static string text(string aTurkish, string aEnglish)
        {
            return mLocale.TwoLetterISOLanguageName == "tr" ? aTurkish : aEnglish;
        }
    }
}

namespace tr.gov.tubitak.uekae.esya.api.common.util
{
    public static class LicenseUtil
    {
        public static void setLicenseXml(Stream aLicense)
        {
            throw new Exception(bundle.I18nSettings.text("Lisans doğrulanamadı.", "The licence could not be verified."));
        }

        public static void setLicensePassword(string aPassword)
        {
            throw new Exception(bundle.I18nSettings.text("Lisans doğrulanamadı.", "The licence could not be verified."));
        }
    }
}
