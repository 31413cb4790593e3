/*
 * Checks a certificate's revocation status against a certificate revocation list (CRL). The online
 * path reads the CRL address from the certificate's distribution point extension and downloads the
 * list. It then passes the bytes to verilenCrlIleKontrolYap, which parses the list, checks its
 * issuer name and signature against the authority certificate, rejects stale lists and looks up
 * the serial number. Results are integer codes rather than exceptions, and most failures print
 * their message to the console. findCrlIssuedBy picks a verified list out of a caller-supplied
 * collection so the same check can run without a download.
 */
using System;
using System.Collections;
using System.Net;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Extension;

namespace KontrolIslemleri
{
    /// <summary>
    /// Sertifika iptal listesi (CRL) kontrolleri. CRL, sertifikanın CRL dağıtım noktasındaki adresten
    /// indirilir, vereni sertifikanın anahtarıyla doğrulanır ve sertifikanın seri numarası listede aranır.
    /// Sonuç kodları DogrulamaNesnesi ve ArsivlemeNesnesi'ndeki CRL kodlarıdır (110-120); kök ya da kendi
    /// kendisine karşı kontrol edilen sertifika için 121 döner.
    /// </summary>
    public class CRLIslemleri
    {
        private const int CRL_DOSYA_OKUNAMADI = 110;
        private const int CRL_DOSYA_YAPISI_BOZUK = 111;
        private const int CRL_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI = 112;
        private const int CRL_DOSYASI_UZERINDEKI_IMZA_GECERSIZ = 113;
        private const int CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI = 114;
        private const int CRL_KONTROLUNE_GORE_SERTIFIKA_IPTAL_EDILMIS = 115;
        private const int CRL_DOSYASINI_IMZALAYAN_ESHS_SERTIFIKASI_BILINMIYOR = 116;
        private const int CRL_KONTROLU_YAPILAMAZ_IMZA_VERI_YAPISI_HATALI = 117;
        private const int CRL_DOSYASI_ESKI = 118;
        private const int CRL_KONTROLUNDE_ISTEMCI_HATASI = 119;
        private const int CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI = 120;
        private const int CRL_KONTROLU_YAPILAMAZ_KOK_SERTIFIKA = 121;

        /// <summary>
        /// DER encoding of the last CRL whose signature verified. It is cleared only by
        /// sertifikaCrlKontroluYap, and it is set before the freshness and revocation checks, so it
        /// can hold a list even when the result is 118 or 115.
        /// </summary>
        private byte[] sonKontroldenCrl;

        public int sertifikaCrlKontroluYap(X509Certificate sertifika, X509Certificate eshsSertifikasi)
        {
            // Passes the local current time; verilenCrlIleKontrolYap converts it to UTC before
            // comparing it with the CRL's dates.
            return sertifikaCrlKontroluYap(sertifika, eshsSertifikasi, DateTime.Now);
        }

        public int sertifikaCrlKontroluYap(X509Certificate sertifika, X509Certificate eshsSertifikasi, DateTime referansZaman)
        {
            // Cleared first so an early return never leaves behind the list from an earlier
            // certificate.
            sonKontroldenCrl = null;
            if (sertifika == null)
                return CRL_KONTROLU_YAPILAMAZ_IMZA_VERI_YAPISI_HATALI;
            if (eshsSertifikasi == null)
                return CRL_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI;
            // Kök sertifika (ya da kendisine karşı kontrol edilen sertifika) için iptal listesi yoktur.
            if (sertifika.Equals(eshsSertifikasi) || new SertifikaZincirIslemleri().verifyCertificate(sertifika, sertifika) == 0)
                return CRL_KONTROLU_YAPILAMAZ_KOK_SERTIFIKA;

            // Only the first URI of a full-name distribution point is used; a null here returns
            // 120 without any network access.
            String adres = getCRLAddressFromCert(sertifika);
            if (adres == null)
                return CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI;

            byte[] crlBytes;
            try
            {
                // The download is synchronous, and any exception from it (bad URI, network
                // failure, HTTP error status) is reported as 110.
                using (WebClient wc = new WebClient())
                {
                    crlBytes = wc.DownloadData(adres);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return CRL_DOSYA_OKUNAMADI;
            }
            // Downloaded bytes go through the same path as an offline check, with the caller's
            // reference time.
            return verilenCrlIleKontrolYap(crlBytes, sertifika, eshsSertifikasi, referansZaman);
        }

        public byte[] sonKontroldenCrlAl()
        {
            return sonKontroldenCrl;
        }

        public String getCRLAddressFromCert(X509Certificate sertifika)
        {
            // GetExtensionValue returns the extension wrapped in an octet string, which
            // FromExtensionValue unwraps before it is parsed as CRL distribution points.
            Asn1OctetString uzanti = sertifika.GetExtensionValue(X509Extensions.CrlDistributionPoints);
            if (uzanti == null)
                return null;
            CrlDistPoint cdp = CrlDistPoint.GetInstance(X509ExtensionUtilities.FromExtensionValue(uzanti));
            foreach (DistributionPoint dp in cdp.GetDistributionPoints())
            {
                // Points without a name, or named relative to the CRL issuer, are skipped.
                if (dp.DistributionPointName == null || dp.DistributionPointName.PointType != DistributionPointName.FullName)
                    continue;
                foreach (GeneralName gn in GeneralNames.GetInstance(dp.DistributionPointName.Name).GetNames())
                {
                    // The first URI-type general name wins. Other name forms, such as directory
                    // names, are ignored, so a point listing a directory name and then a URI
                    // yields that URI.
                    if (gn.TagNo == GeneralName.UniformResourceIdentifier)
                        return DerIA5String.GetInstance(gn.Name).GetString();
                }
            }
            return null;
        }

        public int verilenCrlIleKontrolYap(byte[] crlBytes, X509Certificate sertifika, X509Certificate eshsSertifikasi, DateTime referansZaman)
        {
            // The null checks run in the opposite order to sertifikaCrlKontroluYap, so with both
            // arguments null this returns 112 while the online method returns 117.
            if (eshsSertifikasi == null)
                return CRL_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI;
            if (sertifika == null)
                return CRL_KONTROLU_YAPILAMAZ_IMZA_VERI_YAPISI_HATALI;
            // Local times are converted to UTC. Utc and Unspecified values pass through unchanged.
            referansZaman = utc(referansZaman);
            X509Crl crl;
            try
            {
                // A null result and a parse exception are both reported as 111.
                crl = new X509CrlParser().ReadCrl(crlBytes);
                if (crl == null)
                    return CRL_DOSYA_YAPISI_BOZUK;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return CRL_DOSYA_YAPISI_BOZUK;
            }
            try
            {
                // The issuer name is compared before the signature, so a list from another
                // authority yields 116 rather than 113.
                if (!crl.IssuerDN.Equivalent(eshsSertifikasi.SubjectDN))
                    return CRL_DOSYASINI_IMZALAYAN_ESHS_SERTIFIKASI_BILINMIYOR;
                try
                {
                    crl.Verify(eshsSertifikasi.GetPublicKey());
                }
                catch (Exception)
                {
                    return CRL_DOSYASI_UZERINDEKI_IMZA_GECERSIZ;
                }
                sonKontroldenCrl = crl.GetEncoded();
                // A list without nextUpdate is always stale. Example: with nextUpdate 10:00 UTC, a
                // reference of 10:05 returns 118, while 09:59 continues to the serial lookup.
                if (crl.NextUpdate == null || crl.NextUpdate.Value.CompareTo(referansZaman) < 0)
                    return CRL_DOSYASI_ESKI;

                // The entry is looked up by serial number alone; the issuer was already tied to
                // the list by the name and signature checks. Equal times count as revoked, so a
                // revocation at 12:00 with reference 12:00 returns 115, and with reference 11:59
                // returns 114.
                X509CrlEntry kayit = crl.GetRevokedCertificate(sertifika.SerialNumber);
                // Referans zamandan sonra iptal edilen sertifika o zamanda geçerlidir.
                if (kayit != null && kayit.RevocationDate.CompareTo(referansZaman) <= 0)
                    return CRL_KONTROLUNE_GORE_SERTIFIKA_IPTAL_EDILMIS;
                return CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return CRL_KONTROLUNDE_ISTEMCI_HATASI;
            }
        }

        internal static DateTime utc(DateTime zaman)
        {
            // Also used by OCSPIslemleri so both checks compare times on the same footing.
            return zaman.Kind == DateTimeKind.Local ? zaman.ToUniversalTime() : zaman;
        }

        public CertificateList findCrlIssuedBy(ArrayList crls, X509Certificate eshsSertifikasi)
        {
            // Returns the first CertificateList whose issuer name matches and whose signature
            // verifies under the authority key. Entries of other types, name mismatches and failed
            // verifications are skipped silently. Freshness is not checked here; the caller passes
            // the result to verilenCrlIleKontrolYap for that.
            if (crls == null || eshsSertifikasi == null)
                return null;
            foreach (object o in crls)
            {
                CertificateList cl = o as CertificateList;
                if (cl == null || !cl.Issuer.Equivalent(eshsSertifikasi.SubjectDN))
                    continue;
                try
                {
                    new X509Crl(cl).Verify(eshsSertifikasi.GetPublicKey());
                    return cl;
                }
                catch (Exception)
                {
                }
            }
            return null;
        }
    }
}
