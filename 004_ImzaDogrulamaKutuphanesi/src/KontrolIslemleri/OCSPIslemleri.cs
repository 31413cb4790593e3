/*
 * Checks a certificate's revocation status over OCSP and maps each outcome to an integer code.
 * sorgula builds a request for the certificate's serial number under its authority, posts it to
 * the responder URI from the AIA extension, unwraps the basic response and selects the single
 * response for that certificate. verilenCevabiKontrolEt runs the same checks on stored
 * basic-response bytes without any network call. Both paths end in cevabiDenetle, which finds and
 * verifies the responder certificate, checks times, chains a delegated responder to the trusted
 * list and runs a CRL check on it. Every call overwrites the last-result fields read by the
 * getters, and this instance state has no locking.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Extension;

namespace KontrolIslemleri
{
    /// <summary>
    /// OCSP (RFC 6960) sorguları. İstek, sertifikanın AIA uzantısındaki OCSP adresine HTTP POST ile
    /// gönderilir; gelen BasicOCSPResponse, cevap sertifikası ve onun zinciri ile doğrulanır. Sonuç
    /// kodları DogrulamaNesnesi'ndeki OCSP kodlarıdır (60-69, 131-137).
    /// </summary>
    public class OCSPIslemleri
    {
        private const int OCSP_ADRESI_BULUNAMADI = 60;
        private const int OCSP_BAGLANTISI_KURULAMADI = 61;
        private const int OCSP_YANIT_GECERSIZ = 62;
        private const int OCSP_YANIT_DOGRULAMA_SERTIFIKASI_BULUNAMADI = 63;
        private const int OCSP_YANIT_DOGRULAMA_ISLEMINDE_HATA = 64;
        private const int OCSP_YANIT_BILINMEYEN_IMZA_ALGORITMASI = 65;
        private const int OCSP_SERTIFIKA_GECERLI = 66;
        private const int OCSP_SERTIFIKA_IPTAL_EDILMIS = 67;
        private const int OCSP_SERTIFIKA_BILINMIYOR = 68;
        private const int OCSP_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI = 69;
        private const int OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI = 131;
        private const int OCSP_SORGU_YAPISI_OLUSTURULAMADI = 132;
        private const int OCSP_YANIT_DOGRULAMA_SERTIFIKASI_SURE_HATASI = 133;
        private const int OCSP_YANIT_DOGRULAMA_SERTIFIKASI_CRL_HATASI = 134;
        private const int OCSP_YANIT_ZAMANI_YANIT_SERTIFIKASI_GECERLILIK_SURESI_ILE_UYUMSUZ = 135;
        private const int OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL = 136;
        private const int OCSP_YANIT_ZAMANI_REFERANS_ZAMAN_ILE_UYUMSUZ = 137;

        /// <summary>
        /// Access method compared against each AIA entry to pick the responder location.
        /// </summary>
        private static readonly DerObjectIdentifier OCSP_ERISIM_OID = new DerObjectIdentifier("1.3.6.1.5.5.7.48.1");

        /// <summary>
        /// Trusted authority certificates; when non-empty, a delegated responder's chain must start
        /// at one of them. May be null.
        /// </summary>
        private ArrayList eshsSertifikalari;
        /// <summary>
        /// When true, the responder certificate must be valid at the current clock and its CRL is
        /// downloaded. When false, both of those steps are skipped and only the caller-supplied
        /// lists are searched.
        /// </summary>
        private bool cevapSertifikasiCevrimiciKontrol = true;
        /// <summary>
        /// Hash used by CertificateID for the issuer name and key hashes. It defaults to SHA-1, and
        /// the setter takes an OID string.
        /// </summary>
        private String ocspHashAlgorithm = CertificateID.HashSha1;

        /// <summary>
        /// Holds -1 until the first check or after reset.
        /// </summary>
        private int sonIslemSonucu = -1;
        private byte[] sonOcspCevapIcerigi;
        private Exception sonException;
        private ZincirKontrolSonucu sonZincirKontrolSonucu;

        public void eshsSertifikaListesiYukle(ArrayList sertifikalar)
        {
            eshsSertifikalari = sertifikalar;
        }

        public void setCevapSertifikasiCevrimiciKontrol(bool kontrol)
        {
            cevapSertifikasiCevrimiciKontrol = kontrol;
        }

        public void setOcspHashAlgorithm(String oid)
        {
            ocspHashAlgorithm = oid;
        }

        public void reset()
        {
            // Only the outputs are cleared; the trusted list, the online flag and the hash
            // algorithm keep their settings.
            sonIslemSonucu = -1;
            sonOcspCevapIcerigi = null;
            sonException = null;
            sonZincirKontrolSonucu = null;
        }

        public int sonIslemSonucuAl()
        {
            return sonIslemSonucu;
        }

        public byte[] sonOcspCevapIcerigiAl()
        {
            return sonOcspCevapIcerigi;
        }

        public Exception sonExceptionAl()
        {
            return sonException;
        }

        public ZincirKontrolSonucu sonZincirKontrolSonucuAl()
        {
            return sonZincirKontrolSonucu;
        }

        public int sertifikaOCSPSorgusuYap(X509Certificate sertifika, X509Certificate eshsSertifikasi)
        {
            // With no reference time, a revoked status is always reported as revoked and
            // produced-at is not compared against any time.
            return sorgula(sertifika, eshsSertifikasi, null);
        }

        public int sertifikaOCSPSorgusuYap(X509Certificate sertifika, X509Certificate eshsSertifikasi, DateTime referansZaman)
        {
            return sorgula(sertifika, eshsSertifikasi, referansZaman);
        }

        /// <summary>
        /// Sorgu yapar ve BasicOCSPResponse'un DER kodlamasını döndürür; durum sonIslemSonucuAl() ile okunur.
        /// </summary>
        public byte[] sertifikaOCSPSorgusuYapTumCevabiVer(X509Certificate sertifika, X509Certificate eshsSertifikasi)
        {
            // The result code is discarded here. The bytes are null if the query failed before a
            // basic response was unwrapped, but they are set even when later verification fails,
            // so callers must read sonIslemSonucuAl.
            sorgula(sertifika, eshsSertifikasi, null);
            return sonOcspCevapIcerigi;
        }

        public X509Certificate ocspCevabindanCevapSertifikasiOku(byte[] basicOcspCevabi)
        {
            try
            {
                // A null authority makes only the certificates embedded in the response
                // candidates. A parse failure is stored in sonException and gives null, as does a
                // response with no matching certificate.
                BasicOcspResp cevap = new BasicOcspResp(BasicOcspResponse.GetInstance(Asn1Object.FromByteArray(basicOcspCevabi)));
                return cevapSertifikasiBul(cevap, null);
            }
            catch (Exception e)
            {
                sonException = e;
                return null;
            }
        }

        /// <summary>
        /// İmzada saklanmış bir BasicOCSPResponse'u çevrim dışı denetler; CertID eşleşmesine çağıran bakmıştır.
        /// crls: cevap sertifikasının iptal kontrolünde kullanılacak CertificateList'ler (boş olabilir).
        /// </summary>
        public int verilenCevabiKontrolEt(byte[] basicOcspCevabi, DateTime referansZaman, ArrayList crls)
        {
            BasicOcspResp cevap;
            try
            {
                cevap = new BasicOcspResp(BasicOcspResponse.GetInstance(Asn1Object.FromByteArray(basicOcspCevabi)));
            }
            catch (Exception e)
            {
                sonException = e;
                // Unparsable bytes give 62, the same code as a non-successful online response.
                return sonIslemSonucu = OCSP_YANIT_GECERSIZ;
            }
            // Stored before checking so the getter returns these bytes whatever the outcome;
            // sonException and the chain result are not cleared on this path.
            sonOcspCevapIcerigi = basicOcspCevabi;
            // Only the first single response is evaluated, and the authority certificate is null.
            // The responder must therefore be embedded in the response and go through the chain
            // check against the trusted list. The reference time is always set, so produced-at and
            // revocation time are compared with it.
            return sonIslemSonucu = cevabiDenetle(cevap, cevap.Responses[0], null, CRLIslemleri.utc(referansZaman), crls);
        }

        /// <summary>referansZaman null ise sertifikanın şimdiki durumu sorulur.</summary>
        private int sorgula(X509Certificate sertifika, X509Certificate eshsSertifikasi, DateTime? referansZaman)
        {
            // The outputs are cleared up front, and every return path below assigns
            // sonIslemSonucu.
            sonOcspCevapIcerigi = null;
            sonException = null;
            sonZincirKontrolSonucu = null;
            // Converted once here so cevabiDenetle receives UTC.
            if (referansZaman.HasValue) referansZaman = CRLIslemleri.utc(referansZaman.Value);
            if (eshsSertifikasi == null)
                return sonIslemSonucu = OCSP_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI;

            // A missing OCSP URI and a certificate equal to its own authority both return 60.
            String adres = ocspAdresiAl(sertifika);
            // Kök sertifikanın kendisi için OCSP sorgusu yapılmaz; çağıran CRL kontrolüne geçer.
            if (adres == null || sertifika.Equals(eshsSertifikasi))
                return sonIslemSonucu = OCSP_ADRESI_BULUNAMADI;

            CertificateID id;
            byte[] istek;
            try
            {
                // CertificateID hashes the authority's name and public key with ocspHashAlgorithm;
                // an unusable algorithm lands in the catch and returns 132. The request is
                // unsigned and holds only this one CertID.
                id = new CertificateID(ocspHashAlgorithm, eshsSertifikasi, sertifika.SerialNumber);
                OcspReqGenerator uretici = new OcspReqGenerator();
                uretici.AddRequest(id);
                istek = uretici.Generate().GetEncoded();
            }
            catch (Exception e)
            {
                sonException = e;
                return sonIslemSonucu = OCSP_SORGU_YAPISI_OLUSTURULAMADI;
            }

            byte[] yanit;
            try
            {
                // The DER request is sent as the POST body with an explicit length. Any exception,
                // including an HTTP error status, becomes 61.
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(adres);
                req.Method = "POST";
                req.ContentType = "application/ocsp-request";
                req.Accept = "application/ocsp-response";
                req.ContentLength = istek.Length;
                using (Stream s = req.GetRequestStream())
                {
                    s.Write(istek, 0, istek.Length);
                }
                using (HttpWebResponse resp = (HttpWebResponse)req.GetResponse())
                using (Stream s = resp.GetResponseStream())
                using (MemoryStream ms = new MemoryStream())
                {
                    // The whole response body is read into memory before parsing.
                    s.CopyTo(ms);
                    yanit = ms.ToArray();
                }
            }
            catch (Exception e)
            {
                sonException = e;
                return sonIslemSonucu = OCSP_BAGLANTISI_KURULAMADI;
            }

            BasicOcspResp cevap;
            try
            {
                OcspResponse ocspResponse = OcspResponse.GetInstance(Asn1Object.FromByteArray(yanit));
                // A non-successful status, a missing responseBytes or a response type other than
                // basic all return 62.
                if (ocspResponse.ResponseStatus.Value.IntValue != OcspResponseStatus.Successful
                    || ocspResponse.ResponseBytes == null
                    || !ocspResponse.ResponseBytes.ResponseType.Equals(OcspObjectIdentifiers.PkixOcspBasic))
                    return sonIslemSonucu = OCSP_YANIT_GECERSIZ;
                // Çağıranlar cevabın tam baytlarının özetini aldığı için gelen kodlama aynen saklanır.
                sonOcspCevapIcerigi = ocspResponse.ResponseBytes.Response.GetOctets();
                // Parsing the saved octets keeps the checked response identical to the stored
                // bytes.
                cevap = new BasicOcspResp(BasicOcspResponse.GetInstance(Asn1Object.FromByteArray(sonOcspCevapIcerigi)));
            }
            catch (Exception e)
            {
                sonException = e;
                return sonIslemSonucu = OCSP_YANIT_GECERSIZ;
            }

            SingleResp tekCevap = null;
            foreach (SingleResp sr in cevap.Responses)
            {
                CertificateID cid = sr.GetCertID();
                // A response matches only if both its serial number and its issuer name/key hashes
                // match. The first match is used, and no match returns 136.
                if (cid.SerialNumber.Equals(sertifika.SerialNumber) && cid.MatchesIssuer(eshsSertifikasi))
                {
                    tekCevap = sr;
                    break;
                }
            }
            if (tekCevap == null)
                return sonIslemSonucu = OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL;
            // The authority certificate is passed so it can serve directly as the responder; crls
            // is null because this is the online path.
            return sonIslemSonucu = cevabiDenetle(cevap, tekCevap, eshsSertifikasi, referansZaman, null);
        }

        private int cevabiDenetle(BasicOcspResp cevap, SingleResp tekCevap, X509Certificate eshsSertifikasi, DateTime? referansZaman, ArrayList crls)
        {
            // Checks run in a fixed order and the first failure decides the code. Any unexpected
            // exception is stored and reported as 64, the same code as a failed signature.
            try
            {
                // A null here means no candidate matched the ResponderID, giving 63.
                X509Certificate cevapSertifikasi = cevapSertifikasiBul(cevap, eshsSertifikasi);
                if (cevapSertifikasi == null)
                    return OCSP_YANIT_DOGRULAMA_SERTIFIKASI_BULUNAMADI;
                try
                {
                    // A false result gives 64, while a SecurityUtilityException for an
                    // unrecognised signature algorithm gives 65.
                    if (!cevap.Verify(cevapSertifikasi.GetPublicKey()))
                        return OCSP_YANIT_DOGRULAMA_ISLEMINDE_HATA;
                }
                catch (SecurityUtilityException e)
                {
                    sonException = e;
                    return OCSP_YANIT_BILINMEYEN_IMZA_ALGORITMASI;
                }

                DateTime uretimZamani = cevap.ProducedAt;
                // Produced-at must lie within the responder's validity period, with both ends
                // inclusive.
                if (uretimZamani < cevapSertifikasi.NotBefore || uretimZamani > cevapSertifikasi.NotAfter)
                    return OCSP_YANIT_ZAMANI_YANIT_SERTIFIKASI_GECERLILIK_SURESI_ILE_UYUMSUZ;
                // IsValidNow uses the current clock, not the reference time. The following check
                // truncates the reference to whole seconds: for a reference of 10:00:00.7,
                // produced-at 10:00:00 passes and 09:59:59 returns 137.
                if (cevapSertifikasiCevrimiciKontrol && !cevapSertifikasi.IsValidNow)
                    return OCSP_YANIT_DOGRULAMA_SERTIFIKASI_SURE_HATASI;
                // Cevap, referans zamandan (saniye duyarlığında) önce üretilmişse o zamandaki durumu göstermez.
                if (referansZaman.HasValue && uretimZamani < referansZaman.Value.AddTicks(-(referansZaman.Value.Ticks % TimeSpan.TicksPerSecond)))
                    return OCSP_YANIT_ZAMANI_REFERANS_ZAMAN_ILE_UYUMSUZ;

                // Sertifikayı veren ESHS'nin kendisi imzalamadıysa cevap sertifikası güvenilir listeye zincirlenmelidir.
                if (eshsSertifikasi == null || !cevapSertifikasi.Equals(eshsSertifikasi))
                {
                    // Chain candidates are the trusted list plus the authority certificate. This
                    // branch is always taken for stored responses, since their authority
                    // certificate is null.
                    ArrayList adaylar = new ArrayList();
                    if (eshsSertifikalari != null) adaylar.AddRange(eshsSertifikalari);
                    if (eshsSertifikasi != null) adaylar.Add(eshsSertifikasi);
                    sonZincirKontrolSonucu = new SertifikaZincirIslemleri().zincirDogrulaVeOlustur(cevapSertifikasi, adaylar);
                    // The code treats element 0 of this list as the root and the second-to-last
                    // element as the responder's issuer.
                    ArrayList zincir = sonZincirKontrolSonucu.kokleBaslayanZincirAl();
                    // The chain fails if verification is nonzero or, when the trusted list is
                    // non-empty, its root is not in that list. With a null or empty list, only the
                    // verification result counts.
                    if (sonZincirKontrolSonucu.dogrulamaSonucuAl() != 0
                        || (eshsSertifikalari != null && eshsSertifikalari.Count > 0 && !eshsSertifikalari.Contains(zincir[0])))
                        return OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI;

                    // A responder carrying the no-check extension skips the revocation check on
                    // itself.
                    if (cevapSertifikasi.GetExtensionValue(OcspObjectIdentifiers.PkixOcspNocheck) == null)
                    {
                        // A chain of fewer than two elements makes this index throw, which the
                        // outer catch turns into 64.
                        X509Certificate cevapSertifikasiVereni = (X509Certificate)zincir[zincir.Count - 2];
                        CRLIslemleri crlIslemleri = new CRLIslemleri();
                        int crlSonuc = -1;
                        // Online, the responder's CRL is downloaded and checked at produced-at.
                        // Offline, if no supplied list is issued by the responder's issuer,
                        // crlSonuc stays -1 and the check passes.
                        if (cevapSertifikasiCevrimiciKontrol)
                            crlSonuc = crlIslemleri.sertifikaCrlKontroluYap(cevapSertifikasi, cevapSertifikasiVereni, uretimZamani);
                        else
                        {
                            CertificateList crl = crlIslemleri.findCrlIssuedBy(crls, cevapSertifikasiVereni);
                            if (crl != null)
                                crlSonuc = crlIslemleri.verilenCrlIleKontrolYap(crl.GetDerEncoded(), cevapSertifikasi, cevapSertifikasiVereni, uretimZamani);
                        }
                        // Only -1 (no list), 114 (valid) and 121 (root or self) are accepted. Any
                        // other CRL code, for example 110 or 118, becomes 134.
                        if (crlSonuc != -1 && crlSonuc != 114 && crlSonuc != 121)
                            return OCSP_YANIT_DOGRULAMA_SERTIFIKASI_CRL_HATASI;
                    }
                }

                object durum = tekCevap.GetCertStatus();
                if (durum == CertificateStatus.Good)
                    return OCSP_SERTIFIKA_GECERLI;
                // Any status that is neither good nor revoked, such as unknown, falls through to
                // 68.
                RevokedStatus iptal = durum as RevokedStatus;
                if (iptal != null)
                    // Referans zamandan sonra iptal edilen sertifika o zamanda geçerlidir.
                    return referansZaman.HasValue && iptal.RevocationTime > referansZaman.Value ? OCSP_SERTIFIKA_GECERLI : OCSP_SERTIFIKA_IPTAL_EDILMIS;
                return OCSP_SERTIFIKA_BILINMIYOR;
            }
            catch (Exception e)
            {
                sonException = e;
                return OCSP_YANIT_DOGRULAMA_ISLEMINDE_HATA;
            }
        }

        private X509Certificate cevapSertifikasiBul(BasicOcspResp cevap, X509Certificate eshsSertifikasi)
        {
            // ResponderID carries either a name or a key hash. Embedded certificates are tried
            // before the authority certificate, and the first match wins.
            ResponderID rid = cevap.ResponderId.ToAsn1Object();
            X509Certificate[] sertifikalar = cevap.GetCerts();
            ArrayList adaylar = new ArrayList();
            if (sertifikalar != null) adaylar.AddRange(sertifikalar);
            if (eshsSertifikasi != null) adaylar.Add(eshsSertifikasi);
            foreach (X509Certificate c in adaylar)
            {
                if (rid.Name != null)
                {
                    if (rid.Name.Equivalent(c.SubjectDN))
                        return c;
                }
                else
                {
                    // SHA-1 is taken over the subject public key bit-string contents, without the
                    // algorithm identifier, regardless of ocspHashAlgorithm.
                    byte[] anahtarOzeti = DigestUtilities.CalculateDigest("SHA1",
                        SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(c.GetPublicKey()).PublicKeyData.GetBytes());
                    if (Org.BouncyCastle.Utilities.Arrays.AreEqual(anahtarOzeti, rid.GetKeyHash()))
                        return c;
                }
            }
            return null;
        }

        private static String ocspAdresiAl(X509Certificate sertifika)
        {
            // Returns the first AIA entry whose access method is the OCSP one and whose location
            // is a URI, or null if there is none.
            Asn1OctetString uzanti = sertifika.GetExtensionValue(X509Extensions.AuthorityInfoAccess);
            if (uzanti == null)
                return null;
            AuthorityInformationAccess aia = AuthorityInformationAccess.GetInstance(X509ExtensionUtilities.FromExtensionValue(uzanti));
            foreach (AccessDescription ad in aia.GetAccessDescriptions())
            {
                if (ad.AccessMethod.Equals(OCSP_ERISIM_OID) && ad.AccessLocation.TagNo == GeneralName.UniformResourceIdentifier)
                    return DerIA5String.GetInstance(ad.AccessLocation.Name).GetString();
            }
            return null;
        }
    }
}
