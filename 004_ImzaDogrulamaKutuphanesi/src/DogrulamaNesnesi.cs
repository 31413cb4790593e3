/*
 * Verifies CMS signed-data signatures and plain RSA signatures, then builds the signer's issuer
 * chain from a static in-memory store of CA certificates (kokler). That store is filled beforehand
 * through dizindenKokleriYukle or the kokAltKokSertifikaYukle overloads. The verifiers
 * verifyCmsSignedData, verifyCmsSignedDataSec and basitImzaDogrula check the RSA signature,
 * compare the messageDigest attribute with a fresh hash, walk issuers through
 * addIssuersInStoreToX509CertChain, and wrap one integer result code in SonucBilgileri. Other
 * helpers split serial and parallel signatures into standalone SignedData blobs, read subject
 * fields and attributes from a result, and pass OCSP and CRL checks to KontrolIslemleri. All state
 * is static (the store, the last exception and two behaviour switches) and is shared by every
 * caller in the process. The store must be loaded before any verification, because chain building
 * reads it.
 */
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Text;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Cms;

using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Utilities.Encoders;
using System.Reflection;
using Org.BouncyCastle.Asn1.Ess;
using Org.BouncyCastle.Tsp;

namespace ImzaDogrulamaKutuphanesi
{
    /// <summary>
    /// Bu sınıf, 5070 Sayılı Elektronik İmza Kanun'u altında, Basit Elektronik İmza, 
    /// İmzanın Sertifika Ait Olduğu Kişiye Ait Olduğu ve İmzalanmış Veri İmza Atıldıktan Sonra Değiştirilmediğinin Kontrolleri 
    /// ve Nitelikli Sertifika Kontrolleri Yapmak İçin Kullanılır 
    /// İmzalanmış Veri Temel Olarak CMS SignedData Yapısını Alır.
    /// Fakat Parallel İmza ve İmzalanmış Paralel İmza İçin SignedData temel alınmıştır
    /// 
    /// Bu kütüphanede OCSP ile ilgili kontrollerde "Sertifika İadesi Bekliyor" durumu değerlendirilmemektedir. 
    /// </summary>
    public class DogrulamaNesnesi
    {
        //Sonuç değerleri
        public const int IMZA_GECERLI = 0;
        /// <summary>
        /// Signature result codes; IMZA_GECERLI (0) is the only success value, and basitImzaDogrula
        /// may return an OCSP code from the block below in place of one of these.
        /// </summary>
        public const int IMZA_GECERSIZ = 1;
        public const int IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI = 2;
        public const int IMZA_YAPISI_HATALI = 3;
        public const int IMZA_DOGRULAMA_ISLEMINDE_HATA_OLUSTU = 4;
        public const int IMZA_SAHIBI_SERTIFIKANIN_GECERLILIGI_SONA_ERMIS = 5;
        public const int IMZA_ZAMANI_SERTIFIKA_GECERLILIK_SURESININ_DISINDA = 6;
        public const int IMZA_SAHIBI_SERTIFIKA_BULUNAMADI = 7;
        public const int IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR = 8;

        /// <summary>
        /// OCSP outcome codes sit in 60-69 and 131-137, so they never overlap the signature codes
        /// 0-8 or the CRL codes 110-120; only OCSP_SERTIFIKA_GECERLI (66) is accepted as a good
        /// status by basitImzaDogrula.
        /// </summary>
        public const short OCSP_ADRESI_BULUNAMADI = 60;
        public const short OCSP_BAGLANTISI_KURULAMADI = 61;
        public const short OCSP_YANIT_GECERSIZ = 62;
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_BULUNAMADI = 63;
        public const short OCSP_YANIT_DOGRULAMA_ISLEMINDE_HATA = 64;
        public const short OCSP_YANIT_BILINMEYEN_IMZA_ALGORITMASI = 65;
        public const short OCSP_SERTIFIKA_GECERLI = 66;
        public const short OCSP_SERTIFIKA_IPTAL_EDILMIS = 67;
        public const short OCSP_SERTIFIKA_BILINMIYOR = 68;
        public const short OCSP_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI = 69;
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI = 131;
        public const short OCSP_SORGU_YAPISI_OLUSTURULAMADI = 132;
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_SURE_HATASI = 133;
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_CRL_HATASI = 134;
        public const short OCSP_YANIT_ZAMANI_YANIT_SERTIFIKASI_GECERLILIK_SURESI_ILE_UYUMSUZ = 135;
        public const short OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL = 136;
        public const short OCSP_YANIT_ZAMANI_REFERANS_ZAMAN_ILE_UYUMSUZ = 137;

        /// <summary>
        /// CRL outcome codes, returned by dizindenCRLKontroluYap either directly for address,
        /// download or age problems, or from CRLIslemleri.verilenCrlIleKontrolYap for the final
        /// decision.
        /// </summary>
        public const int CRL_DOSYA_OKUNAMADI = 110;
        public const int CRL_DOSYA_YAPISI_BOZUK = 111;
        public const int CRL_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI = 112;
        public const int CRL_DOSYASI_UZERINDEKI_IMZA_GECERSIZ = 113;
        public const int CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI = 114;
        public const int CRL_KONTROLUNE_GORE_SERTIFIKA_IPTAL_EDILMIS = 115;
        public const int CRL_DOSYASINI_IMZALAYAN_ESHS_SERTIFIKASI_BILINMIYOR = 116;
        public const int CRL_KONTROLU_YAPILAMAZ_IMZA_VERI_YAPISI_HATALI = 117;
        public const int CRL_DOSYASI_ESKI = 118;
        public const int CRL_KONTROLUNDE_ISTEMCI_HATASI = 119;
        public const int CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI = 120;

        /// <summary>
        /// Same value as the -1 returned by imzadanSertifikaOCSPSorgusuYap and
        /// dizindenCRLKontroluYap when an exception escapes; the exception is then kept for
        /// sonHatayiAl.
        /// </summary>
        public const int HATA_EXCEPTION = -1;

        //İşlenen Algoritma OID'leri
        public const String ALGORITMA_SHA1 = "1.3.14.3.2.26";
        /// <summary>
        /// Callers pass these dotted OID strings as hashAlgorithm or ocspHashAlgorithm; they equal
        /// the private OID_ values one for one, so each is accepted by getDigestObjectForObjectId.
        /// </summary>
        public const String ALGORITMA_SHA224 = "2.16.840.1.101.3.4.2.4";
        public const String ALGORITMA_SHA256 = "2.16.840.1.101.3.4.2.1";
        public const String ALGORITMA_SHA384 = "2.16.840.1.101.3.4.2.2";
        public const String ALGORITMA_SHA512 = "2.16.840.1.101.3.4.2.3";
        public const String ALGORITMA_WHIRLPOOL = "1.0.10118.3.0.55";

        //Algoritmalar için ASN.1 nesneleri-OID'ler
        private const String OID_SHA1 = "1.3.14.3.2.26";
        /// <summary>
        /// getDigestObjectForObjectId compares with exact string equality, so any other OID, or the
        /// same OID written differently, yields null and becomes
        /// IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR.
        /// </summary>
        private const String OID_SHA224 = "2.16.840.1.101.3.4.2.4";
        private const String OID_SHA256 = "2.16.840.1.101.3.4.2.1";
        private const String OID_SHA384 = "2.16.840.1.101.3.4.2.2";
        private const String OID_SHA512 = "2.16.840.1.101.3.4.2.3";
        private const String OID_WHIRLPOOL = "1.0.10118.3.0.55";

        //İmzalanmış Veri Yapısında İçerik Belirteci-ContentID için OID
        private const String ATTRIBUTE_CONTENTID_ID = "1.2.840.113549.1.9.16.2.7";

        //Exception ile çıkılması durumunda exception burada tutulur
        private static Exception sonException = null;
        //Elde tutulan Kök ve Ara Sertifikalar
        private static ArrayList kokler = null;

        /// <summary>
        /// Passed to OCSPIslemleri.setCevapSertifikasiCevrimiciKontrol only by
        /// imzadanSertifikaOCSPSorgusuYap; basitImzaDogrula does not apply it, and as a static
        /// value it affects every later query.
        /// </summary>
        private static Boolean checkOcspCertWithCRL = true;

        /// <summary>
        /// When true, both CMS verifiers try to fetch a missing issuer over the network into kokler
        /// before the chain is checked; false until altKokleriOtomatikIndir changes it.
        /// </summary>
        private static Boolean altKokleriWebdenIndir = false;

        /// <summary>
        /// Bu fonksiyon, imzaları doğrulamak için gerekli olan ESHS sağlayıcılarının 
        /// sertifikalarının bulunduğu bir dizi adresi parametre olarak alır ve bulunan 
        /// sertifikaları imzaları doğrularken son arama listesinde kullanmak üzere sınıf içi 
        /// saklar. 
        /// </summary>
        /// <param name="dizin">Sertifika Dosyalarının Bulunduğu Dizin</param>
        /// <returns>Başarı halinde true, Başarısızlık halinde false</returns>
        public static Boolean dizindenKokleriYukle(String dizin)
        {
            try
            {
                // The load runs at most once: a store that already holds certificates is left as
                // it is and success is reported. Loading another directory therefore needs
                // yuklenmisKokleriTemizle first, and a single certificate added earlier through
                // kokAltKokSertifikaYukle also blocks the directory read.
                if (kokler != null && kokler.Count > 0) return true;
                //dizin altındaki dosyaları kontrol edip cert ise intf den almak için
                String[] files = Directory.GetFiles(dizin, "*", SearchOption.AllDirectories);
                // The store is replaced only after GetFiles succeeds; a missing or inaccessible
                // directory throws before this point, so false is returned with kokler unchanged.
                kokler = new ArrayList();
                X509CertificateParser parser = new X509CertificateParser();
                int i;
                byte[] certiBytes;
                X509Certificate cert;
                // Every file in the whole directory tree is tried regardless of its extension, and
                // a file that fails to parse is skipped rather than aborting the load.
                for (i = 0; i < files.Length; i++)
                {
                    // ReadAllBytes is outside the inner try, so a file that cannot be read ends
                    // the whole load with false, while certificates already added stay in the new
                    // list.
                    certiBytes = File.ReadAllBytes(files[i]);
                    try
                    {
                        cert = parser.ReadCertificate(certiBytes);
                        // A null parse result is dropped the same way as a parse exception, so
                        // non-certificate files leave no trace in the count.
                        if (cert != null)
                        {
                            kokler.Add(cert);
                        }
                    }
                    catch (Exception)
                    {
                        // geçersiz sertifika dosyalarını ignore et.
                    }
                }
                // Console diagnostic of how many certificates ended up in the store.
                System.Console.WriteLine("Kok sayisi = " + kokler.Count);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Appends one DER-encoded certificate and creates the store on first use. No duplicate
        /// check is made, so loading the same certificate twice keeps two entries, and any entry
        /// added here makes a later dizindenKokleriYukle call skip its directory.
        /// </summary>
        public static Boolean kokAltKokSertifikaYukle(Byte[] sertifikaByteDizisi)
        {
            try
            {
                if (kokler == null) kokler = new ArrayList();
                X509CertificateParser parser = new X509CertificateParser();
                X509Certificate cert = parser.ReadCertificate(sertifikaByteDizisi);
                if (cert != null)
                {
                    kokler.Add(cert);
                    return true;
                }
                else return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// The base64 text is decoded first; malformed base64 throws inside the try, giving false
        /// with nothing added.
        /// </summary>
        public static Boolean kokAltKokSertifikaYukle(String sertifikaBase64)
        {
            try
            {
                if (kokler == null) kokler = new ArrayList();
                Byte[] sertifikaByteDizisi = System.Convert.FromBase64String(sertifikaBase64);
                X509CertificateParser parser = new X509CertificateParser();
                X509Certificate cert = parser.ReadCertificate(sertifikaByteDizisi);
                if (cert != null)
                {
                    kokler.Add(cert);
                    return true;
                }
                else return false;
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Stores the given certificate object as it is; a null argument returns false and leaves
        /// the store untouched, though the empty store is still created.
        /// </summary>
        public static Boolean kokAltKokSertifikaYukle(Org.BouncyCastle.X509.X509Certificate cert)
        {
            try
            {
                if (kokler == null) kokler = new ArrayList();
                if (cert != null)
                {
                    kokler.Add(cert);
                    return true;
                }
                else return false;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Bu fonksiyon, kütüphanenin o anki referansı altındaki sertifikalar içindeki 
        /// ESHS sertifikalarının sayısını verir
        /// </summary>
        /// <returns>Yüklenmiş  ESHS sertifikalarının sayısı</returns>
        public static int yuklenmisKokSayisiAl()
        {
            // Zero both when nothing was ever loaded and after yuklenmisKokleriTemizle emptied the
            // list.
            if (kokler == null) return 0;
            return kokler.Count;
        }

        /// <summary>
        /// Bu fonksiyon yüklenmiş ESHS sertifika referanslarını temizler
        /// </summary>
        public static void yuklenmisKokleriTemizle()
        {
            // The list is emptied in place, not set to null, so the chain builders still find a
            // list; dizindenKokleriYukle reloads afterwards because its guard needs a count above
            // zero.
            if (kokler != null)
            {
                kokler.Clear();
            }
        }




        /// <summary>
        /// Bu Fonksiyon imzaları doğrulamak için kullanılır.
        /// </summary>
        /// <param name="imzaBytes">İmzayı içeren byte array</param>
        /// <returns></returns>
        public static SonucBilgileri imzaDogrula(Byte[] imzaBytes)
        {

            // A null file name makes verifyCmsSignedData hash the content encapsulated in the
            // signature, so this entry point needs an attached signature.
            return verifyCmsSignedData(imzaBytes, null);
        }
        public static SonucBilgileri dosyaImzasiDogrula(Byte[] imzaBytes, String orijinalVeriDosyasi)
        {
            // The named file on disk is hashed in place of embedded content, which is the path for
            // detached signatures whose data is stored separately.
            return verifyCmsSignedData(imzaBytes, orijinalVeriDosyasi);
        }

        /// <summary>
        /// Bu fonksiyon basit İmza doğrulama için kullanılır
        /// </summary>
        /// <param name="imzaBytes">Kontrol edilecek imza byte cinsinden dizi</param>
        /// <param name="orijinalVeri">Kontrol edilecek orijinal veri byte cinsinden dizi</param>
        /// <param name="sertifika">İmza sahibi sertifikası byte cinsinden dizi</param>
        /// <param name="hashAlgorithm">Hash Algoritmasının İsim Halinde OID'i</param>
        /// <param name="ocspKullan">OCSP kontrolünün yapılıp yapılmayacağı</param>
        /// <param name="ocspHashAlgorithm">OCSP isteğinin hangi özet algoritması ile yapılacağı (OID - String)</param>
        /// <param name="imzaZamaniKullan">İmzanın zamanındaki kontrollerin yapılıp yapılmayacağı</param>
        /// <param name="imzaZamani">İmzanın zamanı</param>
        /// <returns></returns>
        public static SonucBilgileri basitImzaDogrula(Byte[] imzaBytes, Byte[] orijinalVeri, Byte[] sertifika, String hashAlgorithm, Boolean ocspKullan, String ocspHashAlgorithm, Boolean imzaZamaniKullan, DateTime imzaZamani)
        {
            // Holds the OCSP status only; it is written in the OCSP branch before being read, so
            // the initial -1 is never returned.
            int dogrulamaSonucu = -1;
            KontrolIslemleri.OCSPIslemleri ocs = new KontrolIslemleri.OCSPIslemleri();
            X509CertificateParser parser = new X509CertificateParser();
            Org.BouncyCastle.X509.X509Certificate imzaSahibiSertifika;

            try
            {
                // A missing certificate is reported before any parsing, and the result carries no
                // certificates.
                if (sertifika == null)
                {
                    return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_BULUNAMADI, null, null, null);
                }
                else
                {
                    imzaSahibiSertifika = parser.ReadCertificate(sertifika);
                    if (imzaSahibiSertifika == null)
                        return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_BULUNAMADI, null, null, null);

                    ArrayList varsayilanSertifikalar = new ArrayList();
                    varsayilanSertifikalar.Add(imzaSahibiSertifika);
                    varsayilanSertifikalar = addIssuersInStoreToX509CertChain(varsayilanSertifikalar);

                    // The chain is seeded with the signer and extended from kokler, and element 1,
                    // the first issuer found, becomes the CA certificate used for OCSP. A null
                    // chain (issuer not stored) and a one-element chain (signer self-signed and in
                    // the store) both end as IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI.
                    Org.BouncyCastle.X509.X509Certificate varsayilanESHSSertifikasi = ((varsayilanSertifikalar == null) || (varsayilanSertifikalar.Count <= 1)) ? null : (Org.BouncyCastle.X509.X509Certificate)varsayilanSertifikalar[1];
                    if (varsayilanESHSSertifikasi == null) return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, imzaSahibiSertifika, null, null);

                    // The digest is chosen from the caller's hashAlgorithm, not read from the
                    // signature, so the caller must name the algorithm the signer actually used or
                    // the check below fails as IMZA_GECERSIZ.
                    IDigest messageDigest = getDigestObjectForObjectId(hashAlgorithm);
                    if (messageDigest == null) return new SonucBilgileri(IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR, imzaSahibiSertifika, null, varsayilanESHSSertifikasi);
                    // RsaDigestSigner hashes the raw data and checks a PKCS#1 v1.5 signature whose
                    // DigestInfo must carry this same digest algorithm and value.
                    RsaDigestSigner signer = new RsaDigestSigner(messageDigest);
                    // false selects verification mode with the signer certificate's public key.
                    signer.Init(false, imzaSahibiSertifika.GetPublicKey());
                    // orijinalVeri must be non-null; a null array throws here and comes back
                    // through the catch as a processing error with no certificates attached.
                    signer.BlockUpdate(orijinalVeri, 0, orijinalVeri.Length);

                    if (!signer.VerifySignature(imzaBytes))
                        return new SonucBilgileri(IMZA_GECERSIZ, imzaSahibiSertifika, null, varsayilanESHSSertifikasi);

                    //İmza zamanındaki sertifika geçerlilik süresinin kontrolünün yapılması isteniyor ise
                    if (imzaZamaniKullan)
                    {
                        // The window is inclusive: a time equal to NotBefore or NotAfter passes.
                        // Example: NotAfter at 12:00 and imzaZamani at 12:01 makes
                        // NotAfter.CompareTo negative and returns code 6.
                        if ((imzaSahibiSertifika.NotBefore.CompareTo(imzaZamani) > 0) || (imzaSahibiSertifika.NotAfter.CompareTo(imzaZamani) < 0))
                            return new SonucBilgileri(IMZA_ZAMANI_SERTIFIKA_GECERLILIK_SURESININ_DISINDA, imzaSahibiSertifika, null, varsayilanESHSSertifikasi);
                    }

                    // OCSP is optional; without it a valid RSA signature and a stored issuer are
                    // enough for IMZA_GECERLI, and no revocation status is checked.
                    if (ocspKullan)
                    {
                        //OCSP kontrolü yapılması isteniyor ise
                        KontrolIslemleri.OCSPIslemleri ocspIslemleri = new KontrolIslemleri.OCSPIslemleri();
                        // A fresh OCSP helper receives the whole static store and the caller's
                        // request hash algorithm before any query is made.
                        ocspIslemleri.eshsSertifikaListesiYukle(kokler);
                        ocspIslemleri.setOcspHashAlgorithm(ocspHashAlgorithm);
                        // With imzaZamaniKullan the signing time goes to the overload taking a
                        // reference time; otherwise the two-argument overload is used.
                        if (imzaZamaniKullan) dogrulamaSonucu = ocspIslemleri.sertifikaOCSPSorgusuYap(imzaSahibiSertifika, varsayilanESHSSertifikasi, imzaZamani);
                        else dogrulamaSonucu = ocspIslemleri.sertifikaOCSPSorgusuYap(imzaSahibiSertifika, varsayilanESHSSertifikasi);
                        // The raw OCSP response is fetched whatever the outcome, so it is attached
                        // to both the failure and the success result.
                        Byte[] ocspCevap = ocspIslemleri.sonOcspCevapIcerigiAl();
                        // Any status other than 66 becomes the result code itself, so callers can
                        // receive an OCSP code in place of a signature code; an exception kept by
                        // the helper is copied into sonException and into the result text.
                        if (dogrulamaSonucu != OCSP_SERTIFIKA_GECERLI)
                        {
                            SonucBilgileri sb = new SonucBilgileri(dogrulamaSonucu, imzaSahibiSertifika, null, varsayilanESHSSertifikasi, ocspCevap);
                            Exception exc = ocspIslemleri.sonExceptionAl();
                            if (exc != null)
                            {
                                sonException = exc;
                                sb.setExceptionStr(sonException.Message + "\n" + sonException.StackTrace);
                            }
                            return sb;
                        }
                        else
                        {
                            return new SonucBilgileri(IMZA_GECERLI, imzaSahibiSertifika, null, varsayilanESHSSertifikasi, ocspCevap);
                        }
                    }
                    else
                    {
                        return new SonucBilgileri(IMZA_GECERLI, imzaSahibiSertifika, null, varsayilanESHSSertifikasi);
                    }

                }
            }
            catch (Exception e)
            {
                // Unexpected failures are kept in sonException for sonHatayiAl and returned as
                // code 4 with no certificates, even if the signer certificate had already been
                // parsed.
                sonException = e;
                SonucBilgileri sc = new SonucBilgileri(IMZA_DOGRULAMA_ISLEMINDE_HATA_OLUSTU, null, null, null);
                sc.setExceptionStr(e.Message + "\n" + e.StackTrace);
                return sc;
            }
        }

        /// <summary>
        /// Checks only the first SignerInfo, in this order: the RSA signature over its signed
        /// attributes, then the messageDigest attribute against a hash of either the encapsulated
        /// content or a file, then the issuer chain from kokler, then the signing-time window. Each
        /// failure returns at once with its own code, and any exception becomes code 4 with the
        /// exception text.
        /// </summary>
        private static SonucBilgileri verifyCmsSignedData(Byte[] imzaBytes, String orijinalVeriDosyaAdi)
        {
            try
            {
                // Bytes that are not a ContentInfo carrying SignedData throw here, which ends in
                // the catch as code 4 rather than IMZA_YAPISI_HATALI.
                CmsSignedData signed = new CmsSignedData(imzaBytes);
                SignerInformationStore signers = signed.GetSignerInfos();
                ArrayList c = (ArrayList)signers.GetSigners();
                if (c.Count == 0) { return new SonucBilgileri(IMZA_YAPISI_HATALI, null, null, null); }
                // Additional parallel signers are ignored by this method; imzadanParalelImzalariAl
                // can split them into separate blobs for checking one by one.
                SignerInformation signer = (SignerInformation)c[0];
                // The embedded certificates are gathered only to require at least one; the signer
                // certificate is then located separately by getSignerCertFromSignature, which
                // parses the same bytes again.
                IX509Store certificates = signed.GetCertificates("COLLECTION");
                ICollection matches = certificates.GetMatches(new X509CertStoreSelector());
                IEnumerator certEnum = matches.GetEnumerator();
                ArrayList imzadanCikanSertifikalar = new ArrayList();
                while (certEnum.MoveNext())
                {
                    imzadanCikanSertifikalar.Add((Org.BouncyCastle.X509.X509Certificate)certEnum.Current);
                }
                if (imzadanCikanSertifikalar.Count == 0) { return new SonucBilgileri(IMZA_YAPISI_HATALI, null, null, null); }

                //imzayı atan sertifikayı imzadan al
                Org.BouncyCastle.X509.X509Certificate signerCert = getSignerCertFromSignature(imzaBytes);
                // signerCert is null when no embedded certificate matches the SignerID, which is
                // reported by the else branch as IMZA_SAHIBI_SERTIFIKA_BULUNAMADI.
                if (signerCert != null)
                {
                    //signed attribute'lerin digest değerini bul
                    IDigest messageDigest = getDigestObjectForObjectId(signer.DigestAlgOid);
                    // The algorithm comes from the SignerInfo's digestAlgorithm; only the six OIDs
                    // known to getDigestObjectForObjectId are supported.
                    if (messageDigest == null) { return new SonucBilgileri(IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR, null, null, null); }
                    // Signed attributeları byte dizisine çevir
                    Byte[] signedAttrsByteArray = signer.GetEncodedSignedAttributes();
                    //Asn1 nesnesi bu haline Implicit olarak değiştiği için geri ilk haline getiriliyor.
                    signedAttrsByteArray[0] = (Byte)0x31; //set tag'i
                    // The raw signature value checked below against the SET-tagged signed
                    // attribute bytes.
                    Byte[] imzaByteArray = signer.GetSignature();

                    // This digest object is consumed by the RSA check, which is why a new one is
                    // created before hashing the content.
                    RsaDigestSigner signerImzaKontrolu = new RsaDigestSigner(messageDigest);
                    signerImzaKontrolu.Init(false, signerCert.GetPublicKey());
                    signerImzaKontrolu.BlockUpdate(signedAttrsByteArray, 0, signedAttrsByteArray.Length);

                    // A failure means the signed attributes do not match what this key signed; the
                    // result carries the signer certificate and structure but no chain.
                    if (!signerImzaKontrolu.VerifySignature(imzaByteArray))
                    {
                        return new SonucBilgileri(IMZA_GECERSIZ, signerCert, signed, null);
                    }

                    //Bu noktadan sonra imza kriptografik olarak doğrulanmış oluyor.

                    //signed attributes de messageDigest attribute'u var mı diye bak
                    Org.BouncyCastle.Asn1.Cms.Attribute messageDigestAttribute = signer.SignedAttributes[new DerObjectIdentifier(CmsAttributes.MessageDigest.Id)];
                    // Without a messageDigest attribute nothing ties the signed attributes to the
                    // content, so the structure is rejected as malformed.
                    if (messageDigestAttribute == null) { return new SonucBilgileri(IMZA_YAPISI_HATALI, null, null, null); }
                    //varsa değerini Byte[] olarak al
                    DerOctetString odAttrVal = (DerOctetString)messageDigestAttribute.AttrValues[0];
                    // Only the first attribute value is used; a value that is not an OCTET STRING
                    // fails the cast and ends as code 4.
                    Byte[] signedMessageDigest = odAttrVal.GetOctets();

                    //orijinal veri için hash hesapla
                    messageDigest = getDigestObjectForObjectId(signer.DigestAlgOid);
                    // A new instance is needed because the previous one was used up by the
                    // signature check.
                    if (messageDigest == null) return new SonucBilgileri(IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR, null, null, null);
                    // With no file name the content must be encapsulated: the SignedData is
                    // re-read from DER and its eContent taken as an OCTET STRING. A detached
                    // signature has no content there, so the call ends in the catch as code 4.
                    if (orijinalVeriDosyaAdi == null)
                    {
                        Asn1InputStream aIn = new Asn1InputStream(signed.ContentInfo.Content.GetDerEncoded());
                        SignedData signedData = Org.BouncyCastle.Asn1.Cms.SignedData.GetInstance(aIn.ReadObject());
                        DerOctetString orijinalDataOS = (DerOctetString)signedData.EncapContentInfo.Content;
                        Byte[] orijinalData = orijinalDataOS.GetOctets();
                        messageDigest.BlockUpdate(orijinalData, 0, orijinalData.Length);

                    }
                    else
                    {
                        // dosya hashini hesaplamak için kullanılacak buffer
                        Byte[] buff = new Byte[1024 * 10];

                        //dosya hash hesaplanmasına başlanıyor
                        FileStream fs = File.OpenRead(orijinalVeriDosyaAdi);
                        // The file is hashed in 10240-byte blocks without loading it whole; Read
                        // may return fewer bytes than asked, and only bytesRead bytes are fed each
                        // time until it returns 0.
                        int bytesRead = fs.Read(buff, 0, buff.Length);

                        while (bytesRead > 0)
                        {
                            // digesti hesaplanıyor
                            messageDigest.BlockUpdate(buff, 0, bytesRead);

                            bytesRead = fs.Read(buff, 0, buff.Length);
                        }

                        fs.Close();
                    }

                    //hash değerini al
                    Byte[] digestBytes = new byte[messageDigest.GetDigestSize()];
                    // DoFinal writes the digest into digestBytes and resets the digest object.
                    messageDigest.DoFinal(digestBytes, 0);

                    //orijinalin digesti ile signed özelliklerin içindekini karşılaştır
                    if (!areByteArraysEqual(signedMessageDigest, digestBytes))
                        return new SonucBilgileri(IMZA_GECERSIZ, signerCert, signed, null);
                    //orijinal veri digesti olan message digest ile eşleşmedi ise

                    if (altKokleriWebdenIndir)
                    {
                        // Runs only when automatic download is on; a false result, such as an
                        // issuer address missing from the certificate or a failed download, stops
                        // before the chain is built.
                        Boolean altKoklerEklendi = downloadSubRootChainIfNotInStore(signerCert);
                        if (!altKoklerEklendi) return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, signerCert, signed, null);
                    }

                    ArrayList certificateChain = new ArrayList();
                    certificateChain.Add(signerCert);
                    // The chain starts with the signer and grows by recursion through kokler until
                    // a self-signed certificate is reached; null means some issuer is not in the
                    // store.
                    certificateChain = addIssuersInStoreToX509CertChain(certificateChain);
                    if (certificateChain == null)
                        return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, signerCert, signed, null);

                    // Console diagnostic; for signer, intermediate and root this prints 3.
                    Console.WriteLine("Zincir boyutu = " + certificateChain.Count);
                    // The signing time comes from the signingTime signed attribute of the same
                    // bytes; a missing attribute gives null and the validity check below is
                    // skipped entirely.
                    DateTime? imzaOlusturulmaZamani = imzadanOlusturmaZamaniAl(imzaBytes);
                    if (imzaOlusturulmaZamani != null)
                    {
                        // Same inclusive window as basitImzaDogrula, measured against the signing
                        // time and not the current clock, so a certificate that has expired since
                        // then still passes here.
                        if ((signerCert.NotBefore.CompareTo(imzaOlusturulmaZamani) > 0) || (signerCert.NotAfter.CompareTo(imzaOlusturulmaZamani) < 0))
                            return new SonucBilgileri(IMZA_ZAMANI_SERTIFIKA_GECERLILIK_SURESININ_DISINDA, signed, certificateChain);
                    }
                    // The success result is built from the parsed structure and the chain list,
                    // whose first element is the signer certificate.
                    return new SonucBilgileri(IMZA_GECERLI, signed, certificateChain);
                }
                else
                {
                    return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_BULUNAMADI, null, null, null);
                }
            }
            catch (Exception e)
            {
                // Any exception, including parse and I/O failures, becomes code 4 with its message
                // and stack trace in the result.
                SonucBilgileri sc = new SonucBilgileri(IMZA_DOGRULAMA_ISLEMINDE_HATA_OLUSTU, null, null, null);
                sc.setExceptionStr(e.Message + "\n" + e.StackTrace);
                return sc;
            }
        }

        /// <summary>
        /// İmzanın SignedData yapısı olmadan sadece SignerInfo yapısından elde edilip bulunması durumunda 
        /// Paralel İmza ve İmzalanmış Paralel imzalar için bu fonksiyon kullanılmalıdır.
        /// Bu fonksiyon SignedData yapı olmadan imzaları doğrulamak için kullanılır.
        /// </summary>
        /// <param name="imzaBytes">İmzayı içeren byte array</param>
        /// <param name="orijinalVeri">İmzalı veri</param>
        /// <returns></returns>
        public static SonucBilgileri ayrikImzaDogrula(Byte[] imzaBytes, Byte[] orijinalVeri)
        {

            // A null orijinalVeri makes the verifier hash the encapsulated content in place of
            // supplied bytes.
            return verifyCmsSignedDataSec(imzaBytes, orijinalVeri);
        }

        /// <summary>
        /// Runs the same checks as verifyCmsSignedData, but takes the data as a byte array and
        /// builds the chain first so that failure results can carry it. It also requires an ESS
        /// signing-certificate attribute, v1 or v2, whose hash and serial number match the signer
        /// certificate.
        /// </summary>
        private static SonucBilgileri verifyCmsSignedDataSec(Byte[] imzaBytes, Byte[] orijinalVeri)
        {
            try
            {
                CmsSignedData signed = new CmsSignedData(imzaBytes);
                SignerInformationStore signers = signed.GetSignerInfos();
                ArrayList c = (ArrayList)signers.GetSigners();
                if (c.Count == 0) { return new SonucBilgileri(IMZA_YAPISI_HATALI, null, null, null); }
                SignerInformation signer = (SignerInformation)c[0];
                IX509Store certificates = signed.GetCertificates("COLLECTION");
                ICollection matches = certificates.GetMatches(new X509CertStoreSelector());
                IEnumerator certEnum = matches.GetEnumerator();
                ArrayList imzadanCikanSertifikalar = new ArrayList();
                while (certEnum.MoveNext())
                {
                    imzadanCikanSertifikalar.Add((Org.BouncyCastle.X509.X509Certificate)certEnum.Current);
                }
                if (imzadanCikanSertifikalar.Count == 0) { return new SonucBilgileri(IMZA_YAPISI_HATALI, null, null, null); }

                //imzayı atan sertifikayı imzadan al
                Org.BouncyCastle.X509.X509Certificate signerCert = getSignerCertFromSignature(imzaBytes);
                if (signerCert != null)
                {
                    ArrayList varsayilanSertifikalar = new ArrayList();
                    varsayilanSertifikalar.Add(signerCert);
                    // Built early so later results can carry it; it stays null when an issuer is
                    // missing, which is reported only after the cryptographic checks.
                    varsayilanSertifikalar = addIssuersInStoreToX509CertChain(varsayilanSertifikalar);

                    //signed attribute'lerin digest değerini bul
                    IDigest messageDigest = getDigestObjectForObjectId(signer.DigestAlgOid);
                    if (messageDigest == null)
                    {
                        // The cast picks the SonucBilgileri overload whose second parameter is a
                        // CmsSignedData, so the chain still reaches the result when no structure
                        // is attached.
                        return new SonucBilgileri(IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR, (CmsSignedData)null, varsayilanSertifikalar);
                    }
                    // Signed attributeları byte dizisine çevir
                    Byte[] signedAttrsByteArray = signer.GetEncodedSignedAttributes();
                    //Asn1 nesnesi bu haline Implicit olarak değiştiği için geri ilk haline getiriliyor.
                    signedAttrsByteArray[0] = (Byte)0x31; //set tag'i
                    Byte[] imzaByteArray = signer.GetSignature();

                    // Same PKCS#1 v1.5 check over the signed attributes as in verifyCmsSignedData;
                    // the digest object is consumed here.
                    RsaDigestSigner signerImzaKontrolu = new RsaDigestSigner(messageDigest);
                    signerImzaKontrolu.Init(false, signerCert.GetPublicKey());
                    signerImzaKontrolu.BlockUpdate(signedAttrsByteArray, 0, signedAttrsByteArray.Length);

                    if (!signerImzaKontrolu.VerifySignature(imzaByteArray))
                    {
                        // On failure the parsed structure and any chain found are returned with
                        // IMZA_GECERSIZ.
                        return new SonucBilgileri(IMZA_GECERSIZ, signed, varsayilanSertifikalar);
                    }

                    //Bu noktadan sonra imza kriptografik olarak doğrulanmış oluyor.

                    //signed attribute'ler içerisinden  sertifika nitelikleri ve hash değerlerini kontrol et
                    //signed attributes de messageDigest attribute'u var mı diye bak
                    Org.BouncyCastle.Asn1.Cms.Attribute messageDigestAttribute = signer.SignedAttributes[new DerObjectIdentifier(CmsAttributes.MessageDigest.Id)];
                    if (messageDigestAttribute == null)
                    {
                        return new SonucBilgileri(IMZA_YAPISI_HATALI, (CmsSignedData)null, varsayilanSertifikalar);
                    }
                    //varsa değerini Byte[] olarak al
                    DerOctetString odAttrVal = (DerOctetString)messageDigestAttribute.AttrValues[0];
                    // The first attribute value, as an OCTET STRING, holds the expected content
                    // digest.
                    Byte[] signedMessageDigest = odAttrVal.GetOctets();

                    //orijinal veri için hash hesapla
                    messageDigest = getDigestObjectForObjectId(signer.DigestAlgOid);
                    // A fresh digest object is created because the previous one was used by the
                    // signature check.
                    if (messageDigest == null) { return new SonucBilgileri(IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR, (CmsSignedData)null, varsayilanSertifikalar); }

                    // A null orijinalVeri falls back to the encapsulated content, which requires
                    // an attached signature.
                    if (orijinalVeri == null)
                    {
                        Asn1InputStream aIn = new Asn1InputStream(signed.ContentInfo.Content.GetDerEncoded());
                        SignedData signedData = Org.BouncyCastle.Asn1.Cms.SignedData.GetInstance(aIn.ReadObject());
                        DerOctetString orijinalDataOS = (DerOctetString)signedData.EncapContentInfo.Content;
                        Byte[] orijinalData = orijinalDataOS.GetOctets();
                        messageDigest.BlockUpdate(orijinalData, 0, orijinalData.Length);
                    }
                    else
                    {
                        //bytelardan oluşan orijinal veri hashlenirken 10240'ar byte'lık parçalara bölünerek hashleniyor
                        Byte[] parca = null;
                        // Bytes are copied into chunks of at most 10240 and hashed in order, which
                        // gives the same digest as hashing the array at once. Example: 25000 bytes
                        // give chunks of 10240, 10240 and 4520 at i = 0, 10240 and 20480; an empty
                        // array skips the loop and the digest of no data results.
                        for (int i = 0; i < orijinalVeri.Length; i += 10240)
                        {
                            // The last chunk is cut to the remaining length so the copy never
                            // reads past the end of the array.
                            if (i + 10240 > orijinalVeri.Length)
                            {
                                //bu kısmın byte sayısı 10240'ın altında ise
                                parca = new Byte[orijinalVeri.Length - i];
                            }
                            else
                            {
                                //bu kısmında byte sayısı 10240 ise
                                parca = new Byte[10240];
                            }
                            for (int j = 0; j < parca.Length; j++)
                            {
                                parca[j] = orijinalVeri[i + j];
                            }
                            messageDigest.BlockUpdate(parca, 0, parca.Length);
                        }
                    }

                    //hash değerini al
                    Byte[] digestBytes = new byte[messageDigest.GetDigestSize()];
                    messageDigest.DoFinal(digestBytes, 0);

                    //orijinalin digesti ile signed özelliklerin içindekini karşılaştır
                    if (!areByteArraysEqual(signedMessageDigest, digestBytes))
                        return new SonucBilgileri(IMZA_GECERSIZ, signed, varsayilanSertifikalar);
                    //orijinal veri digesti olan message digest ile eşleşmedi ise

                    //sertifika referans kontrolü
                    //ESS SigningCertificateV2
                    //içindeki wrappedIssuerSerial'a bak

                    //wrappedIssuerSerial , ESSCertID türünden yani sha1 için Essif'te tanımlanıyor
                    //Checking on the ESS for signed signature attributes will be identical to Appendix F.2.2 (ESSCertID) except for the following:
                    //        a) Checking ESS SigningCertificateV2 
                    //If the value of the version field is v2, the same signing certificate should be referenced. 
                    //The digest algorithm identifier shall be retrieved from the hashAlgorithm field. 
                    //If this hashAlgorithm field is not present, then SHA-256 shall be used as default. 
                    //The same reference shall be computed for the certificate similarly to the same case in 
                    //the verification of ESS SigningCertificate in Appendix F.2.2.
                    bool referansKontrolu = false;
                    // The attribute found under this OID is parsed as SigningCertificateV2. Each
                    // EssCertIDv2 entry is checked by hashing the whole DER signer certificate
                    // with the algorithm named in that entry, then comparing both the hash and the
                    // serial number.
                    Org.BouncyCastle.Asn1.Cms.Attribute signingCertV2Attr = signer.SignedAttributes[new DerObjectIdentifier("1.2.840.113549.1.9.16.2.47")];
                    if (signingCertV2Attr != null)
                    {
                        // Only the first attribute value is read, and it must be a DER SEQUENCE;
                        // other encodings fail the cast and end as code 4.
                        DerSequence signCertV2 = (DerSequence)signingCertV2Attr.AttrValues[0];
                        SigningCertificateV2 sicsV2 = Org.BouncyCastle.Asn1.Ess.SigningCertificateV2.GetInstance(signCertV2);
                        foreach (EssCertIDv2 essCertIdv2 in sicsV2.GetCerts())
                        {
                            IssuerSerial issuerSerial2 = essCertIdv2.IssuerSerial;
                            // An entry whose algorithm is not one of the six supported OIDs yields
                            // a null digest object, so the BlockUpdate below throws and the catch
                            // returns code 4.
                            AlgorithmIdentifier digestAlg = essCertIdv2.HashAlgorithm;
                            Byte[] certHash = essCertIdv2.GetCertHash();
                            Byte[] imzacert = signerCert.GetEncoded();
                            IDigest checkDigest = getDigestObjectForObjectId(digestAlg.ObjectID.Id);
                            checkDigest.BlockUpdate(imzacert, 0, imzacert.Length);
                            Byte[] checkDigestBytes = new Byte[checkDigest.GetDigestSize()];
                            checkDigest.DoFinal(checkDigestBytes, 0);

                            Boolean isCertHashEqual = areByteArraysEqual(certHash, checkDigestBytes);
                            // A match needs both the hash and the serial number; the issuer name
                            // in IssuerSerial is not compared. One matching entry sets the flag,
                            // so entries for other certificates do not cause a failure.
                            if (isCertHashEqual && (issuerSerial2.Serial.Value.CompareTo(signerCert.SerialNumber) == 0))
                                referansKontrolu = true;
                        }
                    }
                    //  o yoksa ESS SigningCertificate'e bak
                    //The client SHOULD be able to verify ESS CMS signatures containing SigningCertificate. 
                    //For this the client SHALL include code, which makes the following tests:
                    //b) Checking ESS SigningCertificate 
                    //If the value of the version field is v1, then the client shall use SHA-1 hashing algorithm to 
                    //compute the hash of the entire certificate and compare this value with the value of the hash field within the 
                    //ESSCertID structure. This means, that the countersigner has indeed countersigned the signer's signature value. 
                    //If the hash value is not identical then the client shall exit with the result that the signer's certificate does 
                    //not match the countersignature.
                    Org.BouncyCastle.Asn1.Cms.Attribute signingCertAttr = signer.SignedAttributes[new DerObjectIdentifier("1.2.840.113549.1.9.16.2.12")];
                    // The older attribute found under this OID is parsed as SigningCertificate.
                    // Both attributes are examined when present, and a match in either one is
                    // enough.
                    if (signingCertAttr != null)
                    {
                        DerSequence signingCertSeq = (DerSequence)signingCertAttr.AttrValues[0];
                        SigningCertificate sics = Org.BouncyCastle.Asn1.Ess.SigningCertificate.GetInstance(signingCertSeq);
                        foreach (EssCertID essCertId in sics.GetCerts())
                        {
                            IssuerSerial issuerSerial = essCertId.IssuerSerial;
                            // The identifier only carries the SHA-1 OID back into
                            // getDigestObjectForObjectId, which returns a Sha1Digest for the v1
                            // comparison.
                            AlgorithmIdentifier digestAlg = new AlgorithmIdentifier(OID_SHA1);
                            Byte[] certHash = essCertId.GetCertHash();
                            Byte[] imzacert = signerCert.GetEncoded();
                            IDigest checkDigest = getDigestObjectForObjectId(digestAlg.ObjectID.Id);
                            checkDigest.BlockUpdate(imzacert, 0, imzacert.Length);
                            Byte[] checkDigestBytes = new Byte[checkDigest.GetDigestSize()];
                            checkDigest.DoFinal(checkDigestBytes, 0);

                            Boolean isCertHashEqual = areByteArraysEqual(certHash, checkDigestBytes);
                            if (isCertHashEqual && (issuerSerial.Serial.Value.CompareTo(signerCert.SerialNumber) == 0))
                                referansKontrolu = true;
                        }
                    }
                    // With no matching entry, or with neither attribute present, the signature is
                    // treated as invalid even though the RSA and content-digest checks passed.
                    if (!referansKontrolu) return new SonucBilgileri(IMZA_GECERSIZ, signed, varsayilanSertifikalar);

                    //hem messageDigest attribute'undan karşılaştırma yapılıyor, 
                    //hem de sertifika eşleştirmeleri yapılıyor
                    if (altKokleriWebdenIndir)
                    {
                        // Same optional network fetch as in verifyCmsSignedData, run after every
                        // cryptographic check has passed.
                        Boolean altKoklerEklendi = downloadSubRootChainIfNotInStore(signerCert);
                        if (!altKoklerEklendi) return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, signed, varsayilanSertifikalar);
                    }

                    // A null chain means an issuer of the signer was missing from kokler when the
                    // chain was built at the start; it is reported with the signer certificate
                    // attached.
                    if (varsayilanSertifikalar == null)
                    {
                        return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, signerCert, signed, null);
                    }

                    Console.WriteLine("Zincir boyutu = " + varsayilanSertifikalar.Count);

                    // The signing time is read from the same bytes; null skips the validity-window
                    // check.
                    DateTime? imzaOlusturulmaZamani = imzadanOlusturmaZamaniAl(imzaBytes);
                    if (imzaOlusturulmaZamani != null)
                    {
                        // Inclusive window: NotBefore <= signing time <= NotAfter, otherwise code
                        // 6 is returned with the structure and chain.
                        if ((signerCert.NotBefore.CompareTo(imzaOlusturulmaZamani) > 0) || (signerCert.NotAfter.CompareTo(imzaOlusturulmaZamani) < 0))
                            return new SonucBilgileri(IMZA_ZAMANI_SERTIFIKA_GECERLILIK_SURESININ_DISINDA, signed, varsayilanSertifikalar);
                    }

                    return new SonucBilgileri(IMZA_GECERLI, signed, varsayilanSertifikalar);
                }
                else
                {
                    return new SonucBilgileri(IMZA_SAHIBI_SERTIFIKA_BULUNAMADI, null, null, null);
                }
            }
            catch (Exception e)
            {
                SonucBilgileri sc = new SonucBilgileri(IMZA_DOGRULAMA_ISLEMINDE_HATA_OLUSTU, null, null, null);
                sc.setExceptionStr(e.Message + "\n" + e.StackTrace);
                return sc;
            }
        }

        /// <summary>
        /// Bu Fonksiyon Paralel İmza Veya İmzalanmış Paralel İmzalardaki Paralel imzaları CMS SignedData Yapısı Olarak Bulmak İçin Kullanılır
        /// İmza doğruluk kontrolleri yapmaz
        /// </summary>
        /// <param name="imzaBytes">İmzayı içeren byte array</param>
        /// <returns></returns>
        public static Byte[][] imzadanSeriImzalariAl(Byte[] imzaBytes)
        {
            try
            {
                // Follows the countersignature chain of the first signer only; each level's
                // countersignature becomes its own SignedData whose content is the signature value
                // of the level above. Example: signer A countersigned by B, and B by C, yields two
                // blobs, B over A's signature and C over B's. No countersignature gives an empty
                // array, and null means parsing failed or no signer exists.
                CmsSignedData signed = new CmsSignedData(imzaBytes);
                SignerInformationStore signers = signed.GetSignerInfos();
                ArrayList c = (ArrayList)signers.GetSigners();
                if (c.Count == 0) { return null; }
                SignerInformation signer = (SignerInformation)c[0];
                SignerInfo sinfo = signer.ToSignerInfo();

                ArrayList seriImzalar = new ArrayList();

                bool seriImzalariBulmaBitti = false;
                SignerInfo currentSinfo = sinfo;
                while (!seriImzalariBulmaBitti)
                {
                    // getCounterSignatureIfExists returns only the first countersignature
                    // attribute of a SignerInfo, so when a level has several countersigners only
                    // the first branch is followed.
                    SignerInfo csinfo = getCounterSignatureIfExists(currentSinfo);
                    if (csinfo != null)
                    {
                        // Each blob carries the whole certificate set of the outer signature and,
                        // as its content, the EncryptedDigest octets of the level being
                        // countersigned.
                        Byte[] parcaBytes = putCounterSigInSeparateContentInfo(csinfo, currentSinfo.EncryptedDigest.GetOctets(), signed.GetCertificates("COLLECTION"));
                        seriImzalar.Add(parcaBytes);
                        // Moving down one level; the loop ends when a level has no
                        // countersignature attribute.
                        currentSinfo = csinfo;
                    }
                    else
                    {
                        seriImzalariBulmaBitti = true;
                    }
                }
                // The list is copied into a jagged array in the order found, the countersignature
                // nearest the original signer first.
                Byte[][] seriImzaAyrisik = new Byte[seriImzalar.Count][];
                for (int i = 0; i < seriImzalar.Count; i++)
                {
                    seriImzaAyrisik[i] = (Byte[])seriImzalar[i];
                }
                return seriImzaAyrisik;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>        
        /// İmzalanmış Paralel imzaların veya paralel imzaların, CMS SignedData Yapısı'ndaki Paralel imzaları parçalayarak bulmak için kullanılır
        /// </summary>
        /// <param name="imzaBytes">İmzayı içeren byte array</param>
        /// <returns></returns>
        public static Byte[][] imzadanParalelImzalariAl(Byte[] imzaBytes)
        {
            try
            {
                // Splits a SignedData with several SignerInfos into one standalone SignedData per
                // signer, each keeping the original digest algorithms, encapsulated content,
                // certificates and CRLs with only its own SignerInfo. Example: three parallel
                // signers give a three-element array whose index i follows the order of
                // GetSigners.
                CmsSignedData signedData = new CmsSignedData(imzaBytes);

                SignerInformationStore signers = signedData.GetSignerInfos();
                ArrayList c = (ArrayList)signers.GetSigners();
                if (c.Count == 0) return null;

                Byte[][] paralelImzalarBytes = new Byte[c.Count][];
                for (int i = 0; i < c.Count; i++)
                {
                    SignerInformation signer = (SignerInformation)c[i];
                    SignerInfo sinfo = signer.ToSignerInfo();

                    //Ben aldğım imza SignedData yapısı.Parçalamak için gerekli
                    Asn1Encodable[] signerInfos = { sinfo };
                    // The single SignerInfo goes into a DER SET because the signerInfos field of
                    // SignedData is a SET OF SignerInfo.
                    Asn1EncodableVector signerInfosAsn = new Asn1EncodableVector(signerInfos);
                    DerSet setOfSignerInfos = new DerSet(signerInfosAsn);

                    //CMS tanımlarını oluşturma
                    ContentInfo ci = signedData.ContentInfo;

                    // The original SignedData is re-read from DER on each pass, so its fields can
                    // be passed unchanged into the new structure.
                    Asn1InputStream sYapisi = new Asn1InputStream(ci.Content.GetDerEncoded());
                    Asn1Sequence signedDataSeq = (Asn1Sequence)sYapisi.ReadObject();
                    Org.BouncyCastle.Asn1.Cms.SignedData asnSignedData = Org.BouncyCastle.Asn1.Cms.SignedData.GetInstance(signedDataSeq);
                    Org.BouncyCastle.Asn1.Cms.SignedData newasnSignedData = new Org.BouncyCastle.Asn1.Cms.SignedData(asnSignedData.DigestAlgorithms, asnSignedData.EncapContentInfo, asnSignedData.Certificates, asnSignedData.CRLs, setOfSignerInfos);

                    //SignedData yapısı oluşturuldu.
                    //Ardından CMS yapısına çevrildi.Bittiğinde imza DEREncode yapıldı.
                    ContentInfo newci = new ContentInfo(ci.ContentType, newasnSignedData);

                    // The outer ContentInfo keeps the input's content type, so each piece parses
                    // with CmsSignedData just like the input.
                    paralelImzalarBytes[i] = newci.GetDerEncoded();
                }
                return paralelImzalarBytes;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon, Sertifika Sahibinin serialNumber alanındaki TC Kimlik Numarasını elde etmek için kullanılır
        /// </summary>
        /// <param name="sonuc">Doğrulanan uygulamadan dönen doğrulama sonucu</param>
        /// <returns>TC Kimlik Numarası, bulunamazsa NULL değerini döner</returns>
        public static String sertifikadanTCKNAl(SonucBilgileri sonuc)
        {
            try
            {
                // Reads the serialNumber attribute of the subject DN, not the certificate serial
                // number; when several values exist the first is returned, and any exception,
                // including a null result or a missing certificate, gives null.
                ArrayList values = sonuc.getImzaSahibiSertifika().SubjectDN.GetValues(X509Name.SerialNumber);

                if ((values == null) || (values.Count == 0)) return null;
                else return (String)values[0];
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon, Sertifika Sahibinin adını bulmak için kullanılır
        /// </summary>
        /// <param name="sonuc">Doğrulanan uygulamadan dönen doğrulama sonucu</param>
        /// <returns>Sertifika Sahibi Adı, bulunamazsa NULL değerini döner</returns>
        public static String sertifikadanIsimAl(SonucBilgileri sonuc)
        {
            try
            {
                // First CN value of the subject DN; a missing certificate or attribute gives null.
                ArrayList values = sonuc.getImzaSahibiSertifika().SubjectDN.GetValues(X509Name.CN);

                if ((values == null) || (values.Count == 0)) return null;
                else return (String)values[0];
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon, Sertifika Sahibinin Ülkesini bulmak için kullanılır
        /// </summary>
        /// <param name="sonuc">Doğrulanan uygulamadan dönen doğrulama sonucu</param>
        /// <returns>Sertifika Sahibi Ülkesi, bulunamazsa NULL değerini döner</returns>
        public static String sertifikadanUlkeKoduAl(SonucBilgileri sonuc)
        {
            try
            {
                // First C (country) value of the subject DN, or null when absent or on any error.
                ArrayList values = sonuc.getImzaSahibiSertifika().SubjectDN.GetValues(X509Name.C);

                if ((values == null) || (values.Count == 0)) return null;
                else return (String)values[0];
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon, Sertifika Sahibinin, şehirini bulmak için kullanılır
        /// </summary>
        /// <param name="sonuc">Doğrulanan uygulamadan dönen doğrulama sonucu</param>
        /// <returns>Sertifika Sahibi Şehiri, bulunamazsa NULL değerini döner</returns>
        public static String sertifikadanSehirAl(SonucBilgileri sonuc)
        {
            try
            {
                // First L (locality) value of the subject DN, or null when absent or on any error.
                ArrayList values = sonuc.getImzaSahibiSertifika().SubjectDN.GetValues(X509Name.L);

                if ((values == null) || (values.Count == 0)) return null;
                else return (String)values[0];
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the first O value of the subject DN, or null when absent, and null also when the
        /// result holds no signer certificate.
        /// </summary>
        public static String sertifikadanKurumAl(SonucBilgileri sonuc)
        {
            try
            {
                ArrayList values = sonuc.getImzaSahibiSertifika().SubjectDN.GetValues(X509Name.O);

                if ((values == null) || (values.Count == 0)) return null;
                else return (String)values[0];
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the first OU value of the subject DN; certificates with several units give only
        /// the first, and null when none exists.
        /// </summary>
        public static String sertifikadanKurumsalBirimAl(SonucBilgileri sonuc)
        {
            try
            {
                ArrayList values = sonuc.getImzaSahibiSertifika().SubjectDN.GetValues(X509Name.OU);

                if ((values == null) || (values.Count == 0)) return null;
                else return (String)values[0];
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon, Sertifika serinumarasını Hex String halinde bulmak için kullanılır
        /// </summary>
        /// <param name="sonuc">Doğrulanan uygulamadan dönen doğrulama sonucu</param>
        /// <returns>Sertifika Sahibi Serinumarası, bulunamazsa NULL değerini döner</returns>
        public static String sertifikadanSeriNoHexAl(SonucBilgileri sonuc)
        {
            try
            {
                // Base-16 text of the certificate serial number with no leading zeros; for example
                // serial 4096 becomes 1000.
                return sonuc.getImzaSahibiSertifika().SerialNumber.ToString(16);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon, İmza yapısından Orijinal (İmzalanmış) veriyi almak için kullanılır. 
        /// </summary>
        /// <param name="sonuc">Doğrulanan uygulamadan dönen doğrulama sonucu</param>
        /// <returns>Eğer bulunamazsa NULL değerini döner</returns>
        public static byte[] imzadanOrijinalVeriAl(SonucBilgileri sonuc)
        {
            try
            {
                // Works only on results that kept the CmsSignedData; a result built without it, or
                // a detached signature with no embedded content, throws here and gives null.
                CmsSignedData signed = sonuc.getImzaCMSSignedData();
                byte[] orjinalVeri = (byte[])signed.SignedContent.GetContent();
                return orjinalVeri;
            }
            catch (Exception)
            {
                return null;
            }
        }


        /// <summary>
        /// Bu fonksiyon, İmzanın Content-ID'si varsa bunu bulabilmek için kullanılır
        /// </summary>
        /// <param name="sonuc">Doğrulanan uygulamadan dönen doğrulama sonucu</param>
        /// <returns>Eğer bulunamazsa NULL işaretçisi ile döner</returns>
        public static String imzadanIcerikBelirteciAl(SonucBilgileri sonuc)
        {
            try
            {
                // Re-reads the stored SignedData and scans the first SignerInfo's signed
                // attributes for ATTRIBUTE_CONTENTID_ID, decoding its OCTET STRING value as UTF-8.
                // A missing attribute gives null, and so does any cast or parse failure, after
                // printing it to the console.
                CmsSignedData signed = sonuc.getImzaCMSSignedData();
                ContentInfo ci = signed.ContentInfo;
                Asn1InputStream sYapisi = new Asn1InputStream(ci.Content.GetDerEncoded());
                Asn1Sequence signedDataSeq = (Asn1Sequence)sYapisi.ReadObject();
                SignedData asnSignedData = Org.BouncyCastle.Asn1.Cms.SignedData.GetInstance(signedDataSeq);
                DerSequence dseq = (DerSequence)asnSignedData.SignerInfos[0];
                SignerInfo sinfo = new SignerInfo(dseq);
                DerSet authenticatedAttributes = (DerSet)sinfo.AuthenticatedAttributes;
                System.Collections.IEnumerator enumerator = authenticatedAttributes.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    DerSequence attrSeq = (DerSequence)enumerator.Current;
                    Org.BouncyCastle.Asn1.Cms.Attribute attr = new Org.BouncyCastle.Asn1.Cms.Attribute(attrSeq);
                    if (attr.AttrType.Id.Equals(ATTRIBUTE_CONTENTID_ID))
                    {
                        DerOctetString odstring = (DerOctetString)attr.AttrValues[0];
                        String contentID = Encoding.UTF8.GetString(odstring.GetOctets());
                        return contentID;
                    }

                }
                return null;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }


        /// <summary>
        /// Bu fonksiyon, İmzayı üretirken kullanılan ÖzetAlgoritmasının OID'sini bulmak için çağrılır
        /// </summary>
        /// <param name="sonuc">İmza doğrulama sonucu referansı</param>
        /// <returns>Eğer bulunamazsa NULL işaretçisi ile döner</returns>
        public static String imzadanOzetAlgoritmasiOku(SonucBilgileri sonuc)
        {
            try
            {
                // Returns the first SignerInfo's digest algorithm as a dotted OID string, for
                // example 2.16.840.1.101.3.4.2.1, which equals ALGORITMA_SHA256; null on any
                // failure.
                CmsSignedData signed = sonuc.getImzaCMSSignedData();
                ContentInfo ci = signed.ContentInfo;
                Asn1InputStream sYapisi = new Asn1InputStream(ci.Content.GetDerEncoded());
                Asn1Sequence signedDataSeq = (Asn1Sequence)sYapisi.ReadObject();
                SignedData asnSignedData = Org.BouncyCastle.Asn1.Cms.SignedData.GetInstance(signedDataSeq);
                DerSequence dseq = (DerSequence)asnSignedData.SignerInfos[0];
                SignerInfo sinfo = new SignerInfo(dseq);
                return sinfo.DigestAlgorithm.ObjectID.Id;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// bu fonksiyon imzaları doğrularken OCSP istekleri yanıt sertifikaları CRL yayınlamıyorsa bile 
        /// CRL üzerinden kontrol etmek için çağrılır
        /// </summary>
        /// <param name="ocspSertifikasiKontrol">cevap sertifikası ile kontrol etsin mi</param>
        public static void ocspKontrolundeOCSPSertifikasiniCevrimiciKontrolEt(Boolean ocspSertifikasiKontrol)
        {
            // Static setting read anew by imzadanSertifikaOCSPSorgusuYap on each call; it changes
            // all later queries in the process.
            checkOcspCertWithCRL = ocspSertifikasiKontrol;
        }

        /// <summary>
        /// bu fonksiyon imzadan imza sahibi sertifikası ve ESHS sertifikasını elde ederek OCSP
        ///  yapısı oluşturulacak ve OCSP süreci kullanılan kütüphane tarafından yürütülecektir
        ///  OCSP kök sertifikaları kütüphane içi sertifikalar üzerinden kontrol edilir.
        /// </summary>
        /// <param name="sonuc">sonuç</param>
        /// <returns></returns>
        public static int imzadanSertifikaOCSPSorgusuYap(SonucBilgileri sonuc)
        {
            try
            {
                // A new OCSP helper per call, configured with the static switch and the whole
                // store; the returned value is the helper's code, for example 66 for a good
                // status, and -1 only when an exception escapes.
                KontrolIslemleri.OCSPIslemleri ocspIslemleri = new KontrolIslemleri.OCSPIslemleri();
                ocspIslemleri.setCevapSertifikasiCevrimiciKontrol(checkOcspCertWithCRL);
                ocspIslemleri.eshsSertifikaListesiYukle(kokler);
                return ocspIslemleri.sertifikaOCSPSorgusuYap(sonuc.getImzaSahibiSertifika(), sonuc.getESHSSertifikasi());
            }
            catch (Exception e)
            {
                sonException = e;
                return -1;
            }
        }

        /// <summary>
        /// Uses a CRL cached in a local directory under the last path segment of the certificate's
        /// CRL address, and downloads a fresh copy there when the file is missing, empty of a CRL
        /// or past nextUpdate. Example: an address ending in /abc.crl with directory D gives the
        /// file D\abc.crl.
        /// </summary>
        public static int dizindenCRLKontroluYap(String crlDizinAdi, SonucBilgileri sonuc)
        {
            try
            {
                KontrolIslemleri.CRLIslemleri crlIslemleri = new KontrolIslemleri.CRLIslemleri();
                String crlAddress = crlIslemleri.getCRLAddressFromCert(sonuc.getImzaSahibiSertifika());
                if (crlAddress == null) return CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI;

                //dosya adı url'den çıkarılıyor
                int slashIndex = crlAddress.LastIndexOfAny(new char[] { '/', '\\' });
                // LastIndexOfAny handles both slash styles; with no slash the index is -1, so the
                // whole address becomes the file name.
                String crlDosyaAdi = crlAddress.Substring(slashIndex + 1);

                //Dizinde CRL dosyası var mı bak
                String crlDosyaPathAdi = crlDizinAdi + "\\" + crlDosyaAdi;

                //ortak kontrol fonksiyonu kullanılıyor, bu yüzden dizindeki veri byte cinsinden okunuyor
                Boolean yeniCRLyiIndir = false;
                Org.BouncyCastle.X509.X509CrlParser crlReader = new X509CrlParser();
                Org.BouncyCastle.X509.X509Crl crl = null;
                // A cached file is reused only while its nextUpdate still lies after the local
                // clock.
                if (System.IO.File.Exists(crlDosyaPathAdi))
                {
                    //CRL dosyası dizinde var
                    using (FileStream fis = new FileStream(crlDosyaPathAdi, FileMode.Open))
                        crl = crlReader.ReadCrl(fis);
                    // A file from which no CRL can be read is treated like a missing one and
                    // replaced by a download.
                    if (crl == null) yeniCRLyiIndir = true;
                    else
                    {
                        // An exception here, such as a CRL without a nextUpdate value, ends the
                        // whole call through the outer catch with -1.
                        if (crl.NextUpdate.Value.CompareTo(DateTime.Now) < 0) yeniCRLyiIndir = true;
                    }
                }
                else
                {
                    yeniCRLyiIndir = true;
                }

                if (yeniCRLyiIndir)
                {
                    try
                    {
                        WebClient wc = new WebClient();
                        // DownloadFile overwrites the cached file; any download or parse error in
                        // this block returns CRL_DOSYA_OKUNAMADI rather than -1.
                        wc.DownloadFile(crlAddress, crlDosyaPathAdi);
                        using (FileStream fis = new FileStream(crlDosyaPathAdi, FileMode.Open))
                            crl = crlReader.ReadCrl(fis);
                        if (crl == null) return CRL_DOSYA_OKUNAMADI;
                        else
                        {
                            // A freshly downloaded CRL already past its nextUpdate is rejected as
                            // CRL_DOSYASI_ESKI rather than used.
                            if (crl.NextUpdate.Value.CompareTo(DateTime.Now) < 0) return CRL_DOSYASI_ESKI;
                        }
                    }
                    catch (Exception)
                    {
                        return CRL_DOSYA_OKUNAMADI;
                    }
                }

                // The decision is delegated with the current time as reference, so revocation is
                // judged as of now, not at signing time.
                return crlIslemleri.verilenCrlIleKontrolYap(crl.GetEncoded(), sonuc.getImzaSahibiSertifika(), sonuc.getESHSSertifikasi(), DateTime.Now);
            }
            catch (Exception e)
            {
                sonException = e;
                return -1;
            }
        }

        /// <summary>
        ///  Bu fonksiyon imzadan imza sahibinin sertifika bilgilerini almak için kullanılır
        /// </summary>
        /// <param name="imzaBytes"></param>
        /// <returns></returns>
        public static SertifikaBilgileri imzaSahibiSertifikaBilgileriniAl(Byte[] imzaBytes)
        {
            try
            {
                // Only the first signer's embedded certificate is taken, without any signature
                // check; null when it is not embedded.
                Org.BouncyCastle.X509.X509Certificate imzaSahibiSertifika = getSignerCertFromSignature(imzaBytes);
                if (imzaSahibiSertifika != null)
                {
                    SertifikaBilgileri sb = new SertifikaBilgileri();
                    sb.sertifikaYukle(imzaSahibiSertifika.GetEncoded());
                    return sb;
                }
                else return null;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon imzadan imzanın atıldığı zamanı sağlar
        ///  Bu işlem SignedData içerisindeki SignedAttribute'lerdeki SigningTime'dan elde edilir         
        /// </summary>
        /// <param name="imzaBytes"></param>
        /// <returns></returns>
        public static DateTime? imzadanOlusturmaZamaniAl(Byte[] imzaBytes)
        {
            try
            {
                CmsSignedData signed = new CmsSignedData(imzaBytes);
                SignerInformationStore signers = signed.GetSignerInfos();
                ArrayList c = (ArrayList)signers.GetSigners();
                if (c.Count == 0) { return null; }
                SignerInformation signer = (SignerInformation)c[0];
                // No signers, no signed attributes or no signingTime all give null, which the
                // verifiers treat as no time to check.
                Org.BouncyCastle.Asn1.Cms.Attribute signingTimeAttribute = signer.SignedAttributes[new DerObjectIdentifier(CmsAttributes.SigningTime.Id)];
                if (signingTimeAttribute == null) { return null; }
                // Only UTCTime is read; a GeneralizedTime value fails the cast and, like any
                // error, returns null after a console message.
                DerUtcTime attrVal = (DerUtcTime)signingTimeAttribute.AttrValues[0];
                return attrVal.ToDateTime();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Bu fonksiyon sertifikanın nitelikli elektronik sertifika için gerekli QCStatement OID'lerini 
        /// içerip içerimediğini kontrol etmek için kullanılır.
        /// </summary>
        /// <param name="imzaBytes">Kontrol Edilecek İmza Datası</param>
        /// <returns></returns>
        public static Boolean imzadanSertifikaNitelikKontroluYap(Byte[] imzaBytes)
        {
            try
            {
                // When no signer certificate is found sb is null and the call throws, so false is
                // returned; the qualified-certificate test itself is done by SertifikaBilgileri.
                SertifikaBilgileri sb = imzaSahibiSertifikaBilgileriniAl(imzaBytes);
                return sb.sertifikaNitelikKontroluYap();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// bu fonksiyon ESHS sertifikasından başlayarak, bulunabiliyorsa daha üst zinciri
        /// byte dizileri listesi halinde geri gönderir
        /// </summary>
        public static ArrayList sertifikaKokZincirByteDizileriAl(SonucBilgileri sonuc)
        {
            try
            {
                ArrayList kokZincirByteDizileri = new ArrayList();
                // Starts from the result's CA certificate, not the signer; a result without it
                // throws and gives null.
                kokZincirByteDizileri.Add(sonuc.getESHSSertifikasi().GetEncoded());
                // The list holds DER byte arrays from that CA up to a self-signed certificate in
                // the store, or is null when an issuer is missing.
                ArrayList certChainByteArr = addIssuersInStoreToChain(kokZincirByteDizileri);
                return certChainByteArr;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return null;
            }
        }

        /// <summary>
        /// bu fonksiyon sertifikanın crl bilgisi varsa download edip byte dizisi olarak gönderir
        /// </summary>
        /// <param name="sonuc"></param>
        /// <returns></returns>
        public static Byte[] sertifikaIcinCRLIndir(SonucBilgileri sonuc)
        {
            // Downloads from the address listed in the signer certificate each time, with no
            // caching; null on any failure.
            Org.BouncyCastle.X509.X509Crl crl = downloadCRLForCertificate(sonuc.getImzaSahibiSertifika());
            if (crl != null)
                return crl.GetEncoded();
            else return null;
        }

        /// <summary>
        /// Downloads one CRL per entry except the last, which for a chain from
        /// sertifikaKokZincirByteDizileriAl is the top self-signed certificate; any failed download
        /// makes the whole result null. Example: [CA, root] downloads only the CA's CRL, and an
        /// empty list returns an empty list.
        /// </summary>
        public static ArrayList kokZinciriIcinCRLIndir(ArrayList kokZinciriByteDizileri)
        {
            ArrayList CrlByteArr = new ArrayList();
            for (int i = 0; i < kokZinciriByteDizileri.Count - 1; i++)
            {
                X509CertificateParser certParser = new X509CertificateParser();
                X509Certificate zincirSertifikasi = certParser.ReadCertificate((Byte[])kokZinciriByteDizileri[i]);
                Org.BouncyCastle.X509.X509Crl crl = downloadCRLForCertificate(zincirSertifikasi);
                if (crl != null)
                {
                    CrlByteArr.Add(crl.GetEncoded());
                }
                else return null;
            }
            return CrlByteArr;
        }

        public static Exception sonHatayiAl()
        {
            // Only basitImzaDogrula, imzadanSertifikaOCSPSorgusuYap and dizindenCRLKontroluYap
            // store an exception, and it is never cleared, so the value may come from an earlier
            // call.
            return sonException;
        }

        /// <summary>
        /// Bu fonksiyon İmzayı atan sertifikayı imzadan çıkartmak için kullanılır
        /// İmzalanmış Veri İçindeki Sertifikalarla eşleştirme yapılmalı
        /// </summary>
        /// <param name="signatureBytes">İmzayı içeren Byte array</param>
        /// <returns></returns>
        protected internal static Org.BouncyCastle.X509.X509Certificate getSignerCertFromSignature(Byte[] signatureBytes)
        {
            try
            {
                // Selects embedded certificates with the first signer's SignerID and returns the
                // first match; the signature itself is not checked here.
                CmsSignedData signed = new CmsSignedData(signatureBytes);
                SignerInformationStore signers = signed.GetSignerInfos();
                ArrayList c = (ArrayList)signers.GetSigners();
                if (c.Count == 0) { return null; }
                SignerInformation signer = (SignerInformation)c[0];
                IX509Store certificates = signed.GetCertificates("COLLECTION");
                ICollection matches = certificates.GetMatches(signer.SignerID);
                IEnumerator certEnum = matches.GetEnumerator();
                if (certEnum.MoveNext()) return (Org.BouncyCastle.X509.X509Certificate)certEnum.Current;
                else return null;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }


        /// <summary>
        /// QCStatement extensionda bulunan QCStatementlerın OID'lerini çıkarmaktadır
        /// </summary>
        /// <param name="certificate">Sertifika</param>
        /// <returns>QCStatement Yoksa NULL Döner</returns>
        private static String[] getQCStatementOIDsFromCert(Org.BouncyCastle.X509.X509Certificate certificate)
        {
            Asn1OctetString qcstatementExtension = certificate.GetExtensionValue(new DerObjectIdentifier(X509Extensions.QCStatements.Id));
            if (qcstatementExtension == null) return null;
            Asn1InputStream aIn = new Asn1InputStream(qcstatementExtension.GetOctets());
            Asn1Sequence seq = (Asn1Sequence)aIn.ReadObject();
            System.Collections.IEnumerator enumerator = seq.GetEnumerator();
            ArrayList qcstatements = new ArrayList();
            while (enumerator.MoveNext())
            {
                Org.BouncyCastle.Asn1.X509.Qualified.QCStatement statement = Org.BouncyCastle.Asn1.X509.Qualified.QCStatement.GetInstance(enumerator.Current);
                qcstatements.Add(statement);
            }
            if (qcstatements.Count == 0) return null;
            String[] qcStatementOIDs = new String[qcstatements.Count];
            for (int i = 0; i < qcstatements.Count; i++)
            {
                qcStatementOIDs[i] = ((Org.BouncyCastle.Asn1.X509.Qualified.QCStatement)qcstatements[i]).StatementId.Id;
            }
            return qcStatementOIDs;
        }


        /// <summary>
        /// Byte-array twin of addIssuersInStoreToX509CertChain: the last entry is parsed from DER
        /// and issuers are appended as DER bytes, extending the same list in place; null on empty
        /// input or a missing issuer.
        /// </summary>
        private static ArrayList addIssuersInStoreToChain(ArrayList chainUntilNow)
        {
            if (chainUntilNow == null || chainUntilNow.Count == 0)
                return null;
            X509CertificateParser certParser = new X509CertificateParser();
            Org.BouncyCastle.X509.X509Certificate currentCert = certParser.ReadCertificate((Byte[])chainUntilNow[chainUntilNow.Count - 1]);
            // The walk stops at a self-signed certificate, but a lone self-signed starting
            // certificate is accepted only if it is itself in the store.
            if (isDirectIssuer(currentCert, currentCert) && (chainUntilNow.Count > 1 || kokler.Contains(currentCert)))
            {
                return chainUntilNow;
            }
            // The first stored certificate passing isDirectIssuer is taken, so store order decides
            // among several matching issuers.
            for (int i = 0; i < kokler.Count; i++)
            {
                if (isDirectIssuer(currentCert, (Org.BouncyCastle.X509.X509Certificate)kokler[i]))
                {
                    chainUntilNow.Add(((Org.BouncyCastle.X509.X509Certificate)kokler[i]).GetEncoded());
                    return addIssuersInStoreToChain(chainUntilNow);
                }
            }
            return null;
        }
        private static ArrayList addIssuersInStoreToX509CertChain(ArrayList chainUntilNow)
        {
            if (chainUntilNow == null || chainUntilNow.Count == 0)
                return null;
            Org.BouncyCastle.X509.X509Certificate currentCert = (Org.BouncyCastle.X509.X509Certificate)chainUntilNow[chainUntilNow.Count - 1];
            if (isDirectIssuer(currentCert, currentCert) && (chainUntilNow.Count > 1 || kokler.Contains(currentCert)))
            {
                return chainUntilNow;
            }
            for (int i = 0; i < kokler.Count; i++)
            {
                if (isDirectIssuer(currentCert, (Org.BouncyCastle.X509.X509Certificate)kokler[i]))
                {
                    // The list is extended in place, so the caller's list and the returned list
                    // are the same object.
                    chainUntilNow.Add((Org.BouncyCastle.X509.X509Certificate)kokler[i]);
                    return addIssuersInStoreToX509CertChain(chainUntilNow);
                }
            }
            return null;
        }

        /// <summary>
        /// A candidate qualifies only if its subject DN matches the certificate's issuer DN and its
        /// public key verifies the certificate's signature; any verification exception counts as
        /// false. Passing the same certificate twice tests whether it is self-signed.
        /// </summary>
        protected internal static Boolean isDirectIssuer(Org.BouncyCastle.X509.X509Certificate verifiedCert, Org.BouncyCastle.X509.X509Certificate issuerCert)
        {
            if (!verifiedCert.IssuerDN.Equivalent(issuerCert.SubjectDN))
                return false;
            Boolean verificationSuccesfull = false;
            try
            {
                verifiedCert.Verify(issuerCert.GetPublicKey());
                verificationSuccesfull = true;
            }
            catch (Exception)
            {
                verificationSuccesfull = false;
            }
            return verificationSuccesfull;
        }

        /// <summary>
        /// A null CRL address makes DownloadData throw, and like any network or parse failure the
        /// method then returns null after a console message.
        /// </summary>
        private static Org.BouncyCastle.X509.X509Crl downloadCRLForCertificate(Org.BouncyCastle.X509.X509Certificate cert)
        {
            try
            {
                KontrolIslemleri.CRLIslemleri crlIslemleri = new KontrolIslemleri.CRLIslemleri();
                String crlAddress = crlIslemleri.getCRLAddressFromCert(cert);
                WebClient wc = new WebClient();
                byte[] crlBytes = wc.DownloadData(crlAddress);
                X509CrlParser parser = new X509CrlParser();
                return parser.ReadCrl(crlBytes);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns the first value of the first unsigned attribute carrying the countersignature
        /// OID as a SignerInfo. No unsigned attributes, a non-DER set or any parse error gives
        /// null, which callers read as no countersignature.
        /// </summary>
        private static SignerInfo getCounterSignatureIfExists(SignerInfo parentSignerInfo)
        {
            try
            {
                DerSet unAuthAttrSet = (DerSet)parentSignerInfo.UnauthenticatedAttributes;

                System.Collections.IEnumerator enumerator = unAuthAttrSet.GetEnumerator();

                while (enumerator.MoveNext())
                {
                    DerSequence attrSeq = (DerSequence)enumerator.Current;
                    Org.BouncyCastle.Asn1.Cms.Attribute attr = new Org.BouncyCastle.Asn1.Cms.Attribute(attrSeq);
                    /*
                     *id-aa-countersignature OBJECT IDENTIFIER ::= { iso(1) member-body(2) us(840)
                     * rsadsi(113549) pkcs(1) pkcs-9(9) 6 }
                     * */
                    if (attr.AttrType.Id.Equals("1.2.840.113549.1.9.6"))
                    {
                        DerSequence seqCSInfo = (DerSequence)attr.AttrValues[0];
                        SignerInfo counterSinfo = SignerInfo.GetInstance(seqCSInfo);
                        return counterSinfo;
                    }

                }
                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Wraps one countersignature as a complete SignedData. Its encapsulated id-data content is
        /// the parent's signature value, which is what a CMS countersignature signs. The digest
        /// algorithm set holds only the countersigner's algorithm, every certificate from the store
        /// is copied, and the ContentInfo is returned DER-encoded, or null on error.
        /// </summary>
        private static Byte[] putCounterSigInSeparateContentInfo(SignerInfo counterSinfo, Byte[] parentSigValBytes, IX509Store certStore)
        {
            try
            {
                Asn1Encodable[] digestSignerInfos = { counterSinfo.DigestAlgorithm };
                DerSet set = new DerSet(digestSignerInfos);

                //counter signature başlangıcı
                DerObjectIdentifier pkcs7DataOid = new DerObjectIdentifier(CmsObjectIdentifiers.Data.Id);
                DerOctetString octetData = new DerOctetString(parentSigValBytes);
                ContentInfo signedContentInfo = new ContentInfo(pkcs7DataOid, octetData);
                //counter signature sertifika zinciri        
                ICollection certCollection = certStore.GetMatches(new X509CertStoreSelector());
                IEnumerator certEnum = certCollection.GetEnumerator();

                // The array is sized from the collection count and filled in enumeration order,
                // each certificate turned into its ASN.1 structure for the DER SET.
                Asn1Encodable[] certificateZinciri = new Asn1Encodable[certCollection.Count];
                int certSaysi = 0;
                while (certEnum.MoveNext())
                {
                    Asn1InputStream aIn = new Asn1InputStream(((Org.BouncyCastle.X509.X509Certificate)certEnum.Current).GetEncoded());
                    Asn1Sequence aString = (Asn1Sequence)aIn.ReadObject();
                    X509CertificateStructure cs = X509CertificateStructure.GetInstance(aString);
                    certificateZinciri[certSaysi] = cs;
                    certSaysi++;
                }

                DerSet setOfCertificates = new DerSet(certificateZinciri);

                Asn1Encodable[] actualSignerInfos = { counterSinfo };
                DerSet actualSet = new DerSet(actualSignerInfos);

                // CRLs are passed as null, so each piece carries certificates only.
                Org.BouncyCastle.Asn1.Cms.SignedData signedData = new Org.BouncyCastle.Asn1.Cms.SignedData(set, signedContentInfo, setOfCertificates, null, actualSet);
                DerObjectIdentifier signedDataOid = new DerObjectIdentifier(CmsObjectIdentifiers.SignedData.Id);

                ContentInfo ci = new ContentInfo(signedDataOid, signedData);
                Byte[] csval = ci.GetDerEncoded();
                return csval;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Returns a new digest object on every call, so callers never share hashing state; null
        /// for any OID other than the six listed.
        /// </summary>
        protected internal static IDigest getDigestObjectForObjectId(String digestObjectId)
        {
            if (digestObjectId.Equals(OID_SHA1))
            {
                return new Sha1Digest();
            }
            else if (digestObjectId.Equals(OID_SHA224))
            {
                return new Sha224Digest();
            }
            else if (digestObjectId.Equals(OID_SHA256))
            {
                return new Sha256Digest();
            }
            else if (digestObjectId.Equals(OID_SHA384))
            {
                return new Sha384Digest();
            }
            else if (digestObjectId.Equals(OID_SHA512))
            {
                return new Sha512Digest();
            }
            else if (digestObjectId.Equals(OID_WHIRLPOOL))
            {
                return new WhirlpoolDigest();
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Null on either side gives false, even when both are null; otherwise the lengths must
        /// match and the first differing byte ends the loop with false.
        /// </summary>
        protected internal static Boolean areByteArraysEqual(Byte[] b1, Byte[] b2)
        {
            if (b1 == null || b2 == null) return false;
            if (b1.Length != b2.Length) return false;
            for (int i = 0; i < b1.Length; i++)
            {
                if (b1[i] != b2[i])
                    return false;
            }
            return true;
        }

        public static String zamanDamgasiOzetAlgoritmasiAl(byte[] zdBytes)
        {
            try
            {
                // Parses the bytes as an RFC 3161 time-stamp token and returns its message-imprint
                // hash OID without verifying the token's signature; any parse failure gives null.
                CmsSignedData signed = new CmsSignedData(zdBytes);
                TimeStampToken tst = new TimeStampToken(signed);
                return tst.TimeStampInfo.MessageImprintAlgOid;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }


        public static String getAssemblyVersion()
        {
            // Version of the assembly containing this class, as major.minor.build.revision text.
            return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        public static void altKokleriOtomatikIndir(Boolean tercih)
        {
            // Static switch read by both CMS verification paths just before chain building.
            altKokleriWebdenIndir = tercih;
        }

        private static Boolean downloadSubRootChainIfNotInStore(Org.BouncyCastle.X509.X509Certificate toBeVerifiedCert)
        {
            try
            {
                X509Certificate issuerCert = findDirectIssuer(toBeVerifiedCert, kokler);
                if (issuerCert != null)
                {
                    return true;
                }
                else
                {
                    Console.WriteLine("Direct issuer not in store");
                    SertifikaBilgileri sb = new SertifikaBilgileri(toBeVerifiedCert.GetEncoded());
                    String issuerCertAddress = sb.sertifikayiImzalayanESHSSertifikasiAdresiniAl();
                    if (issuerCertAddress == null)
                    {
                        Console.WriteLine("Issuer cert address null");
                        return false;
                    }
                    else
                    {
                        Console.WriteLine("Issuer cert address = " + issuerCertAddress);
                        WebClient wc = new WebClient();
                        byte[] certBytes = wc.DownloadData(issuerCertAddress);
                        X509CertificateParser certParser = new X509CertificateParser();
                        X509Certificate crt2 = certParser.ReadCertificate(certBytes);
                        Console.WriteLine("Downloaded : " + crt2.SubjectDN.ToString());
                        // The downloaded certificate must carry the expected subject and actually
                        // sign toBeVerifiedCert; either mismatch returns false without touching
                        // the store.
                        if (toBeVerifiedCert.IssuerDN.Equivalent(crt2.SubjectDN))
                        {
                            try
                            {
                                toBeVerifiedCert.Verify(crt2.GetPublicKey());
                            }
                            catch (Exception)
                            {
                                Console.WriteLine("tobeVerifiedCert can not be verified by downloaded issuer cert");
                                return false;
                            }


                            // A downloaded self-signed certificate is checked against its own key
                            // and true is returned without adding it to kokler.
                            if (crt2.SubjectDN.Equivalent(crt2.IssuerDN))
                            {
                                try
                                {
                                    crt2.Verify(crt2.GetPublicKey());
                                    return true;
                                }
                                catch (Exception)
                                {
                                    Console.WriteLine("issuer cert verification failure");
                                    return false;
                                }
                            }
                            else
                            {
                                // The intermediate is added before recursing, so it stays in the
                                // store even if a higher level later fails.
                                kokler.Add(crt2);
                                Console.WriteLine("issuer cert added to store");
                                return downloadSubRootChainIfNotInStore(crt2);
                            }
                        }
                        Console.WriteLine("tobeVerifiedCert can not be verified by downloaded issuer cert");
                        return false;
                    }
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return false;
            }
        }

        /// <summary>
        /// First keeps the stored certificates whose subject DN matches the issuer DN, then returns
        /// the first whose public key verifies the certificate; null when none does. The name
        /// filter means a signature check runs only against candidates with the right subject.
        /// </summary>
        private static Org.BouncyCastle.X509.X509Certificate findDirectIssuer(Org.BouncyCastle.X509.X509Certificate tbvcert, ArrayList kokler)
        {
            ArrayList adayKokler = new ArrayList();
            for (int i = 0; i < kokler.Count; i++)
            {
                if (tbvcert.IssuerDN.Equivalent(((Org.BouncyCastle.X509.X509Certificate)kokler[i]).SubjectDN))
                {
                    adayKokler.Add(kokler[i]);
                }
            }
            if (adayKokler.Count == 0) return null;
            Org.BouncyCastle.X509.X509Certificate dogruDenenenKok = null;
            for (int i = 0; i < adayKokler.Count; i++)
            {
                try
                {
                    tbvcert.Verify(((Org.BouncyCastle.X509.X509Certificate)adayKokler[i]).GetPublicKey());
                    dogruDenenenKok = (Org.BouncyCastle.X509.X509Certificate)adayKokler[i];
                    break;
                }
                catch (Exception)
                {
                }
            }
            if (dogruDenenenKok == null) return null;
            return dogruDenenenKok;
        }
    }
}
