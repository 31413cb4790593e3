/*
 * Builds a certificate chain upward from a given certificate. At each step it picks, from a
 * caller-supplied list, the first certificate whose subject matches the current issuer and whose
 * public key verifies the current signature. It stops at a self-signed certificate.
 * verifyCertificate is the one test used both to find each issuer and to detect the root, where a
 * certificate is checked against itself. The result holds a code, a message and the chain ordered
 * root first; on failure it holds the part built so far.
 */
using System;
using System.Collections;
using Org.BouncyCastle.X509;

namespace KontrolIslemleri
{
    /// <summary>
    /// Verilen sertifika listesinden (güvenilir kökler, alt kökler ya da imzadaki sertifika değerleri)
    /// sertifika zincirini kurar ve her halkanın imzasını bir üstündeki sertifikanın anahtarıyla doğrular.
    /// </summary>
    public class SertifikaZincirIslemleri
    {
        public int SERTIFIKA_GECERLI = 0;
        /// <summary>
        /// Failure codes returned in ZincirKontrolSonucu; verifyCertificate itself only ever
        /// returns 0 or 1.
        /// </summary>
        private const int SERTIFIKA_IMZASI_GECERSIZ = 1;
        private const int ZINCIR_TAMAMLANAMADI = 2;
        private const int ZINCIR_OLUSTURMADA_HATA = 3;

        public int verifyCertificate(X509Certificate cert, X509Certificate issuer)
        {
            try
            {
                // The name comparison runs first, so a candidate with the wrong subject is
                // rejected without a signature check. Any exception from Verify, such as a bad
                // signature or an unusable key, also becomes code 1.
                if (!cert.IssuerDN.Equivalent(issuer.SubjectDN))
                    return SERTIFIKA_IMZASI_GECERSIZ;
                cert.Verify(issuer.GetPublicKey());
                return SERTIFIKA_GECERLI;
            }
            catch (Exception)
            {
                return SERTIFIKA_IMZASI_GECERSIZ;
            }
        }

        public ZincirKontrolSonucu zincirDogrulaVeOlustur(X509Certificate sertifika, ArrayList sertifikalar)
        {
            ArrayList zincir = new ArrayList();
            try
            {
                zincir.Add(sertifika);
                X509Certificate simdiki = sertifika;
                // Kendinden imzalı bir sertifikaya (köke) varılana dek her sertifikanın vereni listede aranır.
                while (verifyCertificate(simdiki, simdiki) != SERTIFIKA_GECERLI)
                {
                    X509Certificate veren = null;
                    if (sertifikalar != null)
                    {
                        foreach (object o in sertifikalar)
                        {
                            X509Certificate aday = o as X509Certificate;
                            // Certificates already in the chain are skipped, so each step adds a
                            // new certificate and a cross-signed loop cannot repeat forever. List
                            // entries that are not X509Certificate are ignored.
                            if (aday == null || zincir.Contains(aday))
                                continue;
                            if (verifyCertificate(simdiki, aday) == SERTIFIKA_GECERLI)
                            {
                                veren = aday;
                                break;
                            }
                        }
                    }
                    if (veren == null)
                    {
                        // Example: a leaf L issued by an intermediate I, where I's issuer is not
                        // in the list, gives the chain [I, L] after the reversal, with code 2.
                        zincir.Reverse();
                        return new ZincirKontrolSonucu(ZINCIR_TAMAMLANAMADI,
                            "\"" + simdiki.SubjectDN + "\" sertifikasını imzalayan \"" + simdiki.IssuerDN + "\" sertifikası bulunamadı ya da imza doğrulanamadı", zincir);
                    }
                    zincir.Add(veren);
                    simdiki = veren;
                }
                zincir.Reverse();
                return new ZincirKontrolSonucu(SERTIFIKA_GECERLI, "Sertifika zinciri geçerli", zincir);
            }
            catch (Exception e)
            {
                // The chain may hold only the first certificate when the exception came from the
                // first self-check.
                zincir.Reverse();
                return new ZincirKontrolSonucu(ZINCIR_OLUSTURMADA_HATA, "Sertifika zinciri oluşturulurken hata: " + e.Message, zincir);
            }
        }
    }
}
