/*
 * Builds ESC-X-Long structures by adding certificate values and revocation data (OCSP responses
 * and CRLs) to the signer of a CMS SignedData. It also defines the numeric result codes that this
 * and related operations report. A caller first loads trusted certificates with
 * dizindenKokleriYukle, and that list in kokler then feeds the OCSP helper and the issuer chain
 * search. escxLongYapisiOlustur takes the chain and revocation data from the caller.
 * sonImzaIcinESCXLongYapisiOlustur gathers them itself by walking the signer's chain with OCSP,
 * falling back to CRL, and then re-nests the result through any counter signatures. On a detected
 * failure both builders return null and leave a code in escxLongHataKodu, which
 * escxLongOlusturmaHataKoduAl returns.
 */
#pragma warning disable 1574 // Filter out unknown-to-VS comment errors that are actually fine to compile

using System;
using System.Collections;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Esf;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.Smime;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Utilities;
using Org.BouncyCastle.X509;

using ImzaDogrulamaKutuphanesi;
using KontrolIslemleri;

namespace ImzaDogrulamaKutuphanesi
{
    public partial class ArsivlemeNesnesi
    {
        /// <summary>
        /// Result codes for building an ESC-X-Long structure; the builders store one of these in
        /// escxLongHataKodu right before returning null.
        /// </summary>
        public const int ESCXLONG_OLUSTURULMADI_VERI_YAPISI_HATALI = 81;
        public const int ESCXLONG_OLUSTURULMADI_ZAMAN_DAMGASI_YOK = 82;
        public const int ESCXLONG_OLUSTURULMADI_ESHS_SERTIFIKA_LISTESI_GECERSIZ = 83;
        public const int ESCXLONG_OLUSTURULMADI_OCSP_VE_CRL_SORGUSU_YAPILAMADI = 84;
        public const int ESCXLONG_OLUSTURULMADI_EKSIK_PARAMETRE = 91;
        public const int ESCXLONG_OLUSTURULMADI_ISLEM_SIRASINDA_HATA = 92;
        public const int ESCXLONG_OLUSTURULMADI_OCSP_SORGU_SONUCU_OLUMSUZ = 93;
        public const int ESCXLONG_OLUSTURULMADI_CRL_SORGU_SONUCU_OLUMSUZ = 94;

        /// <summary>
        /// Result codes for verifying an ESC-X-Long structure, where 100 marks a valid result and
        /// each code from 101 to 113 names a separate failure.
        /// </summary>
        public const int ESCXLONG_DOGRULAMA_GECERLI = 100;
        public const int ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRI_BULUNAMADI = 101;
        public const int ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRI_REFERANSLARI_GECERSIZ = 102;
        public const int ESCXLONG_DOGRULAMA_IMZA_SAHIBI_SERTIFIKA_DURUMU_GECERSIZ = 103;
        public const int ESCXLONG_DOGRULAMA_SERTIFIKA_ZINCIRINDE_GECERSIZ_SERTIFIKA = 104;
        public const int ESCXLONG_DOGRULAMA_YAPI_HATASI = 105;
        public const int ESCXLONG_DOGRULAMA_ISLEMINDE_HATA_OLUSTU = 106;
        public const int ESCXLONG_DOGRULAMA_IMZA_SAHIBI_SERTIFIKA_BULUNAMADI = 107;
        public const int ESCXLONG_DOGRULAMA_KOK_GUVENILIR_LISTEDE_DEGIL = 108;
        public const int ESCXLONG_DOGRULAMA_IMZA_GECERSIZ = 109;
        public const int ESCXLONG_DOGRULAMA_IMZA_ZAMANI_SERTIFIKA_GECERLILIK_SURESININ_DISINDA = 110;
        public const int ESCXLONG_DOGRULAMA_IMZA_OZET_ALGORITMASI_DESTEKLENMIYOR = 111;
        public const int ESCXLONG_DOGRULAMA_IPTAL_BILGI_REFERANSLARI_GECERSIZ = 112;
        public const int ESCXLONG_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKA_DURUMU_GECERSIZ = 113;

        /// <summary>
        /// Result codes for failures while creating an archive structure, kept in the 200 range.
        /// </summary>
        public const int ARSIV_OLUSTURULMADI_VERI_YAPISI_HATALI = 201;
        public const int ARSIV_OLUSTURULMADI_ZAMAN_DAMGASI_ALINAMADI = 202;
        public const int ARSIV_OLUSTURULMADI_ESHS_SERTIFIKA_LISTESI_GECERSIZ = 203;
        public const int ARSIV_OLUSTURULMADI_OCSP_SORGUSU_YAPILAMADI = 204;
        public const int ARSIV_OLUSTURULMADI_ISLEM_SIRASINDA_HATA = 212;

        /// <summary>
        /// ARSIV_DOGRULAMA_GECERLI has the value 300, the same as NITELIKLI, so a code can only be
        /// read correctly against the operation that produced it.
        /// </summary>
        public const int ARSIV_DOGRULAMA_GECERLI = 300;
        public const int ARSIV_DOGRULAMA_ZAMAN_DAMGASI_KRIPTOGRAFIK_GECERSIZ = 301;
        public const int ARSIV_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKASI_DOGRULANAMADI = 302;
        public const int ARSIV_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKASI_GECERLI_DEGIL = 303;
        public const int ARSIV_DOGRULAMA_ZAMAN_DAMGASI_SERTIFIKA_BULUNAMADI = 304;
        public const int ARSIV_DOGRULAMA_ZAMAN_DAMGASI_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA = 305;
        public const int ARSIV_DOGRULAMA_ISLEMINDE_HATA_OLUSTU = 309;
        public const int ARSIV_DOGRULAMA_ZAMAN_DAMGASI_ESHS_ZINCIRI_GECERLI_DEGIL = 310;

        /// <summary>
        /// OCSP sorgusu yapılamadı 
        /// </summary>
        public const short OCSP_ADRESI_BULUNAMADI = 60;
        /// <summary>
        /// OCSP sunucusuna bağlantı kurulamadı
        /// </summary>
        public const short OCSP_BAGLANTISI_KURULAMADI = 61;
        /// <summary>
        /// Asn1 formatında bir yanıt gelmedi.
        /// </summary>
        public const short OCSP_YANIT_GECERSIZ = 62;
        /// <summary>
        /// Asn1 formatında imzalayan gönderilmemiş.
        /// </summary>
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_BULUNAMADI = 63;
        /// <summary>
        /// The OCSP codes are short, unlike the int codes around them;
        /// sonImzaIcinESCXLongYapisiOlustur compares OCSP_SERTIFIKA_GECERLI,
        /// OCSP_SERTIFIKA_IPTAL_EDILMIS and OCSP_SERTIFIKA_BILINMIYOR with
        /// OCSPIslemleri.sonIslemSonucuAl(), so these values have to agree with what that class
        /// reports.
        /// </summary>
        public const short OCSP_YANIT_DOGRULAMA_ISLEMINDE_HATA = 64;
        /// <summary>
        /// Desteklenmeyen bir imza algoritması ile imzalanmış.
        /// </summary>
        public const short OCSP_YANIT_BILINMEYEN_IMZA_ALGORITMASI = 65;
        /// <summary>
        /// Sertifika geçerli.
        /// </summary>
        public const short OCSP_SERTIFIKA_GECERLI = 66;
        /// <summary>
        /// Sertifika iptal edilmiş.
        /// </summary>
        public const short OCSP_SERTIFIKA_IPTAL_EDILMIS = 67;
        /// <summary>
        /// A revoked or unknown OCSP status stops sonImzaIcinESCXLongYapisiOlustur and is copied
        /// into ocspHataKodu, while any other status that is not good leads to a CRL fallback
        /// instead.
        /// </summary>
        public const short OCSP_SERTIFIKA_BILINMIYOR = 68;
        /// <summary>
        /// ESHS sertifikasına ulaşılamadı. CRL sorgusu ile kontrol edilemez.
        /// </summary>
        public const short OCSP_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI = 69;


        /// <summary>
        /// OCSP yanıtı dönen ve istemcide yapılan sertifika doğrulama 
        /// işlemi sırasında sertifika zinciri kontrolü hatalı bulundu.
        /// </summary>
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI = 131;
        /// <summary>
        /// None of the codes from 131 to 137 is tested directly in this file, so in
        /// sonImzaIcinESCXLongYapisiOlustur each of them falls into the CRL fallback branch, like
        /// codes 60 to 65 and 69.
        /// </summary>
        public const short OCSP_SORGU_YAPISI_OLUSTURULAMADI = 132;
        /// <summary>
        /// OCSP yanıtı dönen ve istemcide yapılan sertifika doğrulama
        /// işlemi sırasında sertifika geçerlilik süresi kontrolü hatalı bulundu.
        /// </summary>
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_SURE_HATASI = 133;
        /// <summary>
        /// OCSP yanıtı dönen ve istemcide yapılan sertifika doğrulama
        /// işlemi sırasında crl sorgusu hatalı bulundu. Bu değer genelde
        /// OCSP yanıt sertifikasının iptal edilmiş yada sertifika crl bilgilerine
        /// erişilemediği durumlarda beklenir.
        /// </summary>
        public const short OCSP_YANIT_DOGRULAMA_SERTIFIKASI_CRL_HATASI = 134;
        public const short OCSP_YANIT_ZAMANI_YANIT_SERTIFIKASI_GECERLILIK_SURESI_ILE_UYUMSUZ = 135;
        /// <summary>
        /// OCSP sorgusu geçersiz yada sertifikası sorgulanmak istenen 
        /// ESHS ile uyumsuz olabilir. Yada OCSP yanıtı hatalı alındığı
        /// için doğrulanamamış.
        /// </summary>
        public const short OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL = 136;
        public const short OCSP_YANIT_ZAMANI_REFERANS_ZAMAN_ILE_UYUMSUZ = 137;

        /// <summary>
        /// Zamana bağlı doğrulama sorgusu sırasında crl doyasını okurken 
        /// bir hata ile karşılaşıldı. 
        /// </summary>
        public const int CRL_DOSYA_OKUNAMADI = 110;
        /// <summary>
        /// CRL sorgusundan gelen cevap hatalı.
        /// </summary>
        public const int CRL_DOSYA_YAPISI_BOZUK = 111;
        /// <summary>
        /// The CRL codes from 110 to 120 share values with the ESC-X-Long verification codes 110 to
        /// 113; the builder only compares them with results of
        /// CRLIslemleri.sertifikaCrlKontroluYap, so the overlap does not mix there.
        /// </summary>
        public const int CRL_KONTROLU_YAPILAMAZ_ESHS_SERTIFIKASI_BULUNAMADI = 112;
        public const int CRL_DOSYASI_UZERINDEKI_IMZA_GECERSIZ = 113;

        /// <summary>
        /// The only CRL status the builder accepts as success: a CRL is added to the revocation
        /// entries only when sertifikaCrlKontroluYap returns this value.
        /// </summary>
        public const int CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI = 114;

        public const int CRL_KONTROLUNE_GORE_SERTIFIKA_IPTAL_EDILMIS = 115;

        public const int CRL_DOSYASINI_IMZALAYAN_ESHS_SERTIFIKASI_BILINMIYOR = 116;

        public const int CRL_KONTROLU_YAPILAMAZ_IMZA_VERI_YAPISI_HATALI = 117;

        public const int CRL_DOSYASI_ESKI = 118;
        
        public const int CRL_KONTROLUNDE_ISTEMCI_HATASI = 119;

        /// <summary>
        /// Together with CRL_DOSYA_OKUNAMADI, this status maps to
        /// ESCXLONG_OLUSTURULMADI_OCSP_VE_CRL_SORGUSU_YAPILAMADI. Every other unsuccessful CRL
        /// status becomes ESCXLONG_OLUSTURULMADI_CRL_SORGU_SONUCU_OLUMSUZ, apart from 121 in the
        /// certificate fallback branch, which skips the link.
        /// </summary>
        public const int CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI = 120;

        /// <summary>
        /// Revocation list checks use the 500 range and revocation record checks the 600 range,
        /// apart from the 100-range CRL codes above.
        /// </summary>
        public const int IPTAL_LISTESINE_GORE_SERTIFIKA_GECERLI = 500;
        public const int IPTAL_LISTESINE_GORE_SERTIFIKA_GECERSIZ = 501;
        public const int IPTAL_LISTESI_VERILEN_SERTIFIKA_ICIN_DEGIL = 502;
        public const int IPTAL_LISTESI_IMZASI_GECERLI_DEGIL = 503;
        public const int IPTAL_LISTESI_ISLENIRKEN_HATA_OLUSTU = 504;

        public const int IPTAL_KAYDI_BULUNAMADI = 601;
        public const int IPTAL_KAYDI_KONTROLUNDE_HATA_OLUSTU = 602;

        /// <summary>
        /// Qualified certificate check codes reuse 300 to 304, and the policy codes reuse 310,
        /// values also taken by the archive verification codes; the key usage codes continue at
        /// 320.
        /// </summary>
        public const int NITELIKLI                                  = 300;
        public const int NITELIKLI_DEGIL_ETSI_OID_EKSIK             = 301;
        public const int NITELIKLI_DEGIL_BTK_OID_EKSIK              = 302;
        public const int NITELIKLI_DEGIL_QC_UZANTI_EKSIK            = 303;
        public const int NITELIKLI_DEGIL_QC_ACIKLAMA_EKSIK          = 304;

        public const int ILKELER_UYGUN                              = 310;
        public const int ILKELER_UZANTISI_EKSIK                     = 311;
        public const int ILKELER_BTK_IBARESI_EKSIK                  = 312;

        public const int ANAHTAR_KULLANIMI_INKAR_EDILEMEZLIK_TAMAM  = 320;
        public const int ANAHTAR_KULLANIMI_INKAR_EDILEMEZLIK_EKSIK  = 321;
        public const int ANAHTAR_KULLANIMI_UZANTISI_EKSIK           = 322;
        

        /// <summary>
        /// Object identifiers of CMS unsigned attributes in the id-aa arc: signature time stamp,
        /// certificate and revocation references, certificate and revocation values, and the two
        /// archive time stamp forms.
        /// </summary>
        private const string SIGNATURE_TIMESTAMP_ATTRIBUTE_OBJ_ID = "1.2.840.113549.1.9.16.2.14";
        private const string CERTIFICATE_REFS_ATTRIBUTE_OBJ_ID = "1.2.840.113549.1.9.16.2.21";
        private const string REVOCATION_REFS_ATTRIBUTE_OBJ_ID = "1.2.840.113549.1.9.16.2.22";
        private const string CERTIFICATE_VALUES_ATTRIBUTE_OBJ_ID = "1.2.840.113549.1.9.16.2.23";
        private const string REVOCATION_VALUES_ATTRIBUTE_OBJ_ID = "1.2.840.113549.1.9.16.2.24";
        private const string ARCHIVE_TIMESTAMP_ATTRIBUTE_OBJ_ID = "1.2.840.113549.1.9.16.2.27";
        private const string ARCHIVE_TIMESTAMP_V2_ATTRIBUTE_OBJ_ID = "1.2.840.113549.1.9.16.2.48";

        /// <summary>
        /// Digest algorithm object identifiers for SHA-1, the SHA-2 family and Whirlpool, public so
        /// that callers can name algorithms by identifier.
        /// </summary>
        public const string SHA_1 = "1.3.14.3.2.26";
        public const string SHA_224 = "2.16.840.1.101.3.4.2.4";
        public const string SHA_256 = "2.16.840.1.101.3.4.2.1";
        public const string SHA_384 = "2.16.840.1.101.3.4.2.2";
        public const string SHA_512 = "2.16.840.1.101.3.4.2.3";
        public const string WHIRLPOOL = "1.0.10118.3.0.55";

        /// <summary>
        /// Internal result codes for revocation reference checks, kept in the 700 range apart from
        /// every public code above.
        /// </summary>
        private const int REV_REF_OK = 700;
        // rev exception
        private const int REV_REV_CHECK_EXCEPTION = 701;
        // response is null object
        private const int REV_VAL_EMPTY = 702;
        private const int REV_VALS_ATTRIBUTE_NOT_FOUND = 703;
        private const int REV_REF_ATTRIBUTE_NOT_FOUND = 704;
        private const int REV_REF_COUNT_MORE_THAN_VAL_COUNT = 705;
        private const int REV_REF_UNMATCHED_OCSP = 706;
        private const int REV_REF_MISMATCH_OCSP = 707;
        private const int REV_REF_UNMATCHED_CRL = 708;
        private const int REV_REF_MISMATCH_CRL = 709;
        // unmatched revocation info found in ref attribute
        private const int REV_REF_UNMATCHED_REFERENCE = 710;

        /// <summary>
        /// Certificate reference, CRL reference and OCSP reference check codes use the 800, 900 and
        /// 1000 ranges, so each group stays distinct from the others and from the public codes.
        /// </summary>
        private const int CERT_REF_OK = 800;
        private const int CERT_VALS_ATTRIBUTE_NOT_FOUND = 801;
        private const int CERT_REF_ATTRIBUTE_NOT_FOUND = 802;
        private const int CERT_REF_CHECK_EXCEPTION = 803;
        private const int CERT_REF_COUNT_MORE_THAN_VAL_COUNT = 804;
        private const int CERT_REF_UNMATCHED_CERT = 805;
        private const int CERT_REF_HASH_ERROR = 806;

        private const int REF_CRL_OK = 900;
        private const int REF_CRL_HASH_ERROR = 901;
        private const int REF_CRL_NAME_ERROR = 902;
        private const int REF_CRL_TIME_ERROR = 903;
        private const int REF_CRL_NUMBER_ERROR = 904;
        private const int REF_CRL_EXCEPTION = 905;

        private const int REF_OCSP_OK = 1000;
        private const int REF_OCSP_TIME_ERROR = 1001;
        private const int REF_OCSP_HASH_ERROR = 1002;
        private const int REF_OCSP_ID_ERROR = 1003;
        private const int REF_OCSP_EXCEPTION = 1004;

        /// <summary>
        /// Holds the last failure code of escxLongYapisiOlustur or
        /// sonImzaIcinESCXLongYapisiOlustur; neither clears it on success, so it is only meaningful
        /// after a null return.
        /// </summary>
        private int escxLongHataKodu;
        /// <summary>
        /// Set only when OCSP reports a chain certificate as revoked or unknown, and then holds
        /// that raw OCSP status next to the ESC-X-Long code.
        /// </summary>
        private int ocspHataKodu;
        private int arsivlemeHataKodu;

        /// <summary>
        /// Trusted certificates read by dizindenKokleriYukle, null until that call; the OCSP query
        /// method and sonImzaIcinESCXLongYapisiOlustur both read it, so loading has to come first.
        /// </summary>
        private ArrayList kokler;
        private ArrayList istenmeyenOzetAlgoritmalari;
        private int iptalKontrolDurumuKodu;
        private String escxlongDogrulamaHataMesaji;
        private Exception escxlongDogrulamaException;
        private String unmatchedCertCNInEscxlong;
        private int iptalReferansKontrolSonucu;
        private int kokCevrimiciIptalKontrolSonucu;
        private CertificateList referansKontrolundeUnmatchedCrl;
        private BasicOcspResponse referansKontrolundeUnmatchedOcspResp;
        private String certCNOfUnmatchedRevRef;
        private ZincirKontrolSonucu sonOcspZincirKontrolSonucu;
        private String zincirDogrulamaInfo;
        private int zincirDogrulamaHataKodu;

        /// <summary>
        /// Belirtilen dizindeki tüm güvenilir kökleri,
        /// belirtilen dizin ve alt dizinlerinden okur.
        /// </summary>
        /// <param name="dizin">Kök sertifikalarının bulunduğu dizin</param>
        /// <returns>İşlem başarılı ise true değil ise false</returns>
        public bool dizindenKokleriYukle(String dizin)
        {
            // The list is replaced before any file is read, so a failure part way through leaves
            // kokler holding only the certificates parsed up to that point while the method
            // returns false.
            try
            {
                // Every file under the directory and its subdirectories is read whatever its
                // extension, and a file that cannot be opened or parsed throws and ends the whole
                // load.
                String[] dosyalar = System.IO.Directory.GetFiles(dizin, "*", System.IO.SearchOption.AllDirectories);
                kokler = new ArrayList();
                X509CertificateParser sertParser = new X509CertificateParser();

                for (int i = 0; i < dosyalar.Length; i++)
                {
                    System.IO.FileStream fs = new System.IO.FileStream(dosyalar[i], System.IO.FileMode.Open, System.IO.FileAccess.Read);
                    // The whole file goes to the parser as one buffer, and ReadCertificate takes
                    // only the first certificate it finds in it.
                    byte[] sertBytes = new byte[fs.Length];
                    fs.Read(sertBytes, 0, sertBytes.Length);
                    fs.Close();

                    X509Certificate cer = sertParser.ReadCertificate(sertBytes);
                    // A null parse result is skipped rather than treated as an error, so the load
                    // can still return true.
                    if (cer != null)
                    {
                        kokler.Add(cer);
                    }
                }
                return true;
            }
            catch (Exception)
            {

            }
            return false;
        }



        /// <summary>
        /// Reads the signer certificate embedded in a CMS signature and returns the full encoded
        /// OCSP response for it, queried against the given issuing ESHS certificate.
        /// </summary>
        public byte[] imzadanSertifikaOCSPSorgusuYapTumCevabiVer(byte[] imza, byte[] eshsSertifikasiByteDizisi)
        {
            try
            {
                // Parsing as CmsSignedData first makes input that is not CMS fail here, and the
                // exception is passed on to the caller by the catch below.
                CmsSignedData cmsSD = new CmsSignedData(imza);
                SertifikaBilgileri sb = DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(imza);

                X509CertificateParser sertParser = new X509CertificateParser();
                X509Certificate imzaSahibiSertifikasi = sertParser.ReadCertificate(sb.sertifikaAl());
                X509Certificate eshsSertifikasi = sertParser.ReadCertificate(eshsSertifikasiByteDizisi);

                // A new OCSPIslemleri is loaded with kokler on each call, so roots loaded later by
                // dizindenKokleriYukle take effect on the next query.
                OCSPIslemleri ocspIslemleri = new OCSPIslemleri();
                ocspIslemleri.eshsSertifikaListesiYukle(kokler);

                // The response bytes are returned as they are; this method does not look at the
                // query's result code.
                return ocspIslemleri.sertifikaOCSPSorgusuYapTumCevabiVer(imzaSahibiSertifikasi, eshsSertifikasi);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// imzalanmış veriden ESC-XLong yapei oluşturur.
        /// </summary>
        /// <param name="zamanDamgaliImza">
        /// Zaman damgalı imzalanmış veri
        /// </param>
        /// <param name="eshsSertifikaByteDizileri">
        /// imzalanmış veriyi imzalayan sertifikayı imzalayan ESHS Sertifikasları ve üstleri
        /// ESHS, KO, ÜSTLER gibi, ilk eleman imzacının sertifikasını yayınlayan ESHS olmalı.
        /// Örnek: Bir kişinin imzası var ve sertifikasını Verisign adlı kamu sm yayınlamış,
        /// doğrulamayı yapacak kişinin elinde de Verisign'in güvenilir kökü var. Burada gönderilecek değer
        /// Verisign sertifikası olmalı, bu durumda ESC-X-L imzalı veri içersindeki ValueInfo nesnesine
        /// Verisign sertifikası ve Verisign'in kök sertifikası konulmalı.
        /// ESC-X-T'den farkı, bu fonksiyon imza sertifikasını da alıyor olması gerekiyor.
        /// </param>
        /// <returns>
        /// clr. ESCXLong yapısı.
        /// </returns>
        public byte[] escxLongYapisiOlustur(byte[] zamanDamgaliImza, ArrayList eshsSertifikaByteDizileri, byte[] imzaSahibiSertifikaOCSPCevabi, byte[] imzaSahibiSertifikaCRLBytes, ArrayList eshsCRLByteDizileri)
        {
            // Checks run in a fixed order: CMS parse, time stamp presence, at least one revocation
            // input, signer certificate, then a non-empty ESHS list. The first check that fails
            // sets escxLongHataKodu and returns null.
            try
            {
                CmsSignedData cmsSD = null;
                try
                {
                    cmsSD = new CmsSignedData(zamanDamgaliImza);
                }
                catch (Exception)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_VERI_YAPISI_HATALI;
                    return null;
                }

                ZamanDamgasiNesnesi zDamgasi;
                try
                {
                    zDamgasi = new ZamanDamgasiNesnesi();
                    // Only a MissingFieldException while reading the time stamp counts as a
                    // missing time stamp; any other exception reaches the outer catch, where it is
                    // written to the console and rethrown.
                    zDamgasi.imzadanZamanDamgasiOku(zamanDamgaliImza);
                }
                catch (System.MissingFieldException)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ZAMAN_DAMGASI_YOK;
                    return null;
                }

                // Either the OCSP response or the CRL of the signer certificate is enough; both
                // being null is the only case rejected here, and eshsCRLByteDizileri is not
                // checked at all.
                if (imzaSahibiSertifikaOCSPCevabi == null && imzaSahibiSertifikaCRLBytes == null)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_EKSIK_PARAMETRE;
                    return null;
                }

                SertifikaBilgileri sb = DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(zamanDamgaliImza);
                X509CertificateParser sertParser = new X509CertificateParser();
                X509Certificate imzaSahibiSertifikasi = sertParser.ReadCertificate(sb.sertifikaAl());

                // An empty list is rejected with a code, while a null list throws on Count and is
                // rethrown by the outer catch.
                if (eshsSertifikaByteDizileri.Count == 0)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ESHS_SERTIFIKA_LISTESI_GECERSIZ;
                    return null;
                }

                
                // ContentInfo yapısının Content attribute'unu alıyorum(BouncyCastle'daki bug)
                ContentInfo cInfo = cmsSD.ContentInfo;
                // Decoding the DER of Content again yields a SignedData whose SignerInfos can be
                // taken apart and rebuilt.
                Asn1InputStream asn1is = new Asn1InputStream(cInfo.Content.GetDerEncoded());
                Asn1Sequence seq = (Asn1Sequence) asn1is.ReadObject();
                SignedData sd = SignedData.GetInstance(seq);
                // Only the first SignerInfo is read, and the cast expects it to be encoded as a
                // DER sequence.
                DerSequence ds = (DerSequence)sd.SignerInfos[0];
                SignerInfo sif = new SignerInfo(ds);

                // The five-argument overload receives the certificates and revocation data exactly
                // as the caller gave them; no OCSP or CRL query is made on this path.
                SignerInfo newSI = updateSignerInfoForESCXLong(sif, imzaSahibiSertifikasi, eshsSertifikaByteDizileri, imzaSahibiSertifikaOCSPCevabi, imzaSahibiSertifikaCRLBytes, eshsCRLByteDizileri);


                // The new signer set holds just the updated SignerInfo, so the output has exactly
                // one signer even if the input had more.
                Asn1Encodable[] sdArr = new Asn1Encodable[] { newSI };
                Asn1EncodableVector nw = new Asn1EncodableVector(sdArr);
                DerSet set = new DerSet(nw);

                // Digest algorithms, encapsulated content, certificates and CRLs are carried over,
                // so the rebuilt SignedData differs from the input only in its signer set.
                SignedData nwSD = new SignedData(sd.DigestAlgorithms, sd.EncapContentInfo, sd.Certificates, sd.CRLs, set);

                ContentInfo newCI = new ContentInfo(cInfo.ContentType, nwSD);

                // The result is a DER-encoded ContentInfo that keeps the original content type.
                return newCI.GetDerEncoded();

            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message + "\n" + ex.StackTrace);
                throw ex;
            }
        }

        /// <summary>
        /// escxLongYapisiOlustur fonksiyonu null döndürürse bu
        /// fonksiyonu çağırarak dönüş kodunu alın.
        /// </summary>
        /// <returns></returns>
        public int escxLongOlusturmaHataKoduAl()
        {
            // After a successful build this may still hold the code of an earlier failure.
            return escxLongHataKodu;
        }


        /// <summary>
        /// imzalanmış veriden ESC-XLong yapei oluşturur.
        /// </summary>
        /// <param name="imzaByteDizisi">
        /// önceki tüm zaman damgalarını içeren imzalı veri. bu veri üzerindeki en son 
        /// zaman damasi dikkate alınacak.
        /// 
        /// imza nesnesi (zaman damgalı yada zaman damgalı değil ) 
        /// ve tüm counter siglar imza cpoundUnsignedAttribute listesine bu yapı eklenerek
        /// imzaya eklenir.
        /// 
        /// </param>
        /// <returns>
        /// clr. ESCXLong yapısı.
        /// </returns>
        public byte[] sonImzaIcinESCXLongYapisiOlustur(byte[] imzaByteDizisi)
        {
            // Works on the newest signature, which is the last counter signature if there is one
            // and otherwise the main signer. It gathers revocation data itself by querying OCSP
            // and CRL instead of taking it from the caller.
            try
            {
                CmsSignedData cmsSD = null;
                try
                {
                    cmsSD = new CmsSignedData(imzaByteDizisi);
                }
                catch (Exception)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_VERI_YAPISI_HATALI;
                    return null;
                }

                byte[] imzaBytes = null;
                bool csAvailable = false;

                // Example: with counter signatures [c0, c1, c2] the target is c2 and csAvailable
                // is true, while with none the whole input is the target.
                byte[][] counterSigArr = DogrulamaNesnesi.imzadanSeriImzalariAl(imzaByteDizisi);
                if (counterSigArr.Length > 0)
                {
                    imzaBytes = counterSigArr[counterSigArr.Length - 1];
                    csAvailable = true;
                }
                else
                {
                    imzaBytes = imzaByteDizisi;
                }

                ZamanDamgasiNesnesi zDamgasi;
                try
                {
                    zDamgasi = new ZamanDamgasiNesnesi();
                    // The time stamp has to be on the target signature itself, so a time-stamped
                    // main signer does not help when the last counter signature has no time stamp.
                    zDamgasi.imzadanZamanDamgasiOku(imzaBytes);
                }
                catch (System.MissingFieldException)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ZAMAN_DAMGASI_YOK;
                    return null;
                }

                CmsSignedData cmsSD2 = null;
                SignerInfo sif = null;

                if (csAvailable)
                {
                    // A counter signature is parsed from its own bytes, while with no counter
                    // signatures the already parsed input is reused.
                    cmsSD2 = new CmsSignedData(imzaBytes);
                }
                else
                {
                    cmsSD2 = cmsSD;
                }

                // ContentInfo yapısının Content attribute'unu alıyorum(BouncyCastle'daki bug)
                ContentInfo cInfo = cmsSD2.ContentInfo;
                Asn1InputStream asn1is = new Asn1InputStream(cInfo.Content.GetDerEncoded());
                Asn1Sequence seq = (Asn1Sequence)asn1is.ReadObject();
                SignedData sd = SignedData.GetInstance(seq);
                DerSequence ds = (DerSequence)sd.SignerInfos[0];
                sif = new SignerInfo(ds);

                // The signer certificate comes from the target signature, so for a counter
                // signature it is the counter signer's certificate.
                SertifikaBilgileri sb = DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(imzaBytes);
                X509CertificateParser sertParser = new X509CertificateParser();
                X509Certificate imzaSahibiSertifikasi = sertParser.ReadCertificate(sb.sertifikaAl());

                // sortIssuerChain builds the signer's issuer chain from kokler, and a null result
                // means no chain was found, which stops the build.
                ArrayList eshsSertifikalari = sortIssuerChain(imzaSahibiSertifikasi, kokler);
                if (eshsSertifikalari == null)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ESHS_SERTIFIKA_LISTESI_GECERSIZ;
                    return null;
                }

                // The list starts with the signer, followed by the returned issuers in reverse
                // order, and the loop treats each entry's successor as its issuer. Example: a
                // returned list [A, B] gives [signer, B, A], and the loop checks the signer
                // against B, then B against A.
                ArrayList remainingChain = new ArrayList();
                remainingChain.Add(imzaSahibiSertifikasi);
                for (int i = eshsSertifikalari.Count - 1; i >= 0; i--)
                {
                    remainingChain.Add(eshsSertifikalari[i]);
                }

                ArrayList sortedRemainingChain = new ArrayList();
                for (int i = eshsSertifikalari.Count - 1; i >= 0; i--)
                {
                    sortedRemainingChain.Add(eshsSertifikalari[i]);
                }

                // One OCSPIslemleri instance serves every link, and sonIslemSonucuAl reads the
                // status of the query just made, so each status check has to follow its own query.
                OCSPIslemleri ocspIslemleri = new OCSPIslemleri();
                ocspIslemleri.eshsSertifikaListesiYukle(kokler);

                // ocspOrCrlResponses collects entries tagged 1 for OCSP response bytes and 2 for
                // CRL bytes, while revValuesArr collects the certificates to embed as values.
                ArrayList ocspOrCrlResponses = new ArrayList();
                ArrayList revValuesArr = new ArrayList();
                //
                // for issuer we need not do a NOCSP check - we can't anyways,
                // since we don't have any information on it.
                //
                for (int i = 0; i < remainingChain.Count - 1; i++)
                {
                    X509Certificate cert = (X509Certificate)remainingChain[i];
                    X509Certificate issuerCert = (X509Certificate)remainingChain[i + 1];

                    byte[] ocspOrCrlBytes = ocspIslemleri.sertifikaOCSPSorgusuYapTumCevabiVer(cert, issuerCert);

                    // A good OCSP answer is kept, and then the responder certificate is itself
                    // checked unless it carries the id-pkix-ocsp-nocheck extension.
                    if (ocspIslemleri.sonIslemSonucuAl() == OCSP_SERTIFIKA_GECERLI)
                    {
                        OCSPResponseOrCRL rev = new OCSPResponseOrCRL(1, ocspOrCrlBytes);
                        ocspOrCrlResponses.Add(rev);
                        X509Certificate ocspCert = ocspIslemleri.ocspCevabindanCevapSertifikasiOku(ocspOrCrlBytes);

                        Asn1OctetString nocspBasic = ocspCert.GetExtensionValue(OcspObjectIdentifiers.PkixOcspNocheck);
                        if (nocspBasic == null)
                        {
                            CRLIslemleri crlKntrl = new CRLIslemleri();
                            X509Certificate issuersIssuerCert = null;
                            // Only kokler is searched for the responder's issuer, and if several
                            // entries match, the last one wins; with no match the build stops with
                            // the OCSP failure code.
                            for (int k = 0; k < kokler.Count; k++)
                            {
                                if (DogrulamaNesnesi.isDirectIssuer(ocspCert, (X509Certificate)kokler[k]))
                                    issuersIssuerCert = (X509Certificate)kokler[k];
                            }
                            if (issuersIssuerCert == null)
                            {
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_SORGU_SONUCU_OLUMSUZ;
                                return null;
                            }

                            // The responder certificate is checked by CRL only; when it is good,
                            // that CRL becomes a second revocation entry for the link and the
                            // responder certificate joins the values.
                            int status = crlKntrl.sertifikaCrlKontroluYap(ocspCert, issuersIssuerCert);
                            if (status == CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                            {
                                OCSPResponseOrCRL rev2 = new OCSPResponseOrCRL(2, crlKntrl.sonKontroldenCrlAl());
                                ocspOrCrlResponses.Add(rev2);
                                Console.WriteLine("Adding OCSP cert to values list");
                                revValuesArr.Add(ocspCert);
                            }
                            else
                            {
                                if (status == CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI || status == CRL_DOSYA_OKUNAMADI)
                                {
                                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_VE_CRL_SORGUSU_YAPILAMADI;
                                    return null;
                                }
                                else
                                {
                                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_CRL_SORGU_SONUCU_OLUMSUZ;
                                    return null;
                                }
                            }
                        }
                    }
                    else if (ocspIslemleri.sonIslemSonucuAl() == OCSP_SERTIFIKA_IPTAL_EDILMIS ||
                            ocspIslemleri.sonIslemSonucuAl() == OCSP_SERTIFIKA_BILINMIYOR)
                    {
                        // Revoked or unknown is final for the link: the build stops and the OCSP
                        // status is kept in ocspHataKodu, with no CRL retry.
                        escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_SORGU_SONUCU_OLUMSUZ;
                        ocspHataKodu = ocspIslemleri.sonIslemSonucuAl();
                        return null;
                    }
                    else
                    {
                        // Any OCSP status other than the three above falls back to a CRL check of
                        // the same certificate against its issuer.
                        CRLIslemleri crlKntrl = new CRLIslemleri();
                        int status = crlKntrl.sertifikaCrlKontroluYap(cert, issuerCert);
                        if (status == CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                        {
                            byte[] crlBytes = crlKntrl.sonKontroldenCrlAl();
                            OCSPResponseOrCRL rev = new OCSPResponseOrCRL(2, crlBytes);
                            ocspOrCrlResponses.Add(rev);
                        }
                        else if (status == 121)
                        {
                            // Status 121, which has no named constant in this file, skips to the
                            // next link, so for this link no revocation entry is added and
                            // issuerCert is not added to revValuesArr.
                            continue;
                        }
                        else
                        {
                            if (status == CRL_KONTROLU_YAPILAMAZ_SERTIFIKADA_ADRES_BULUNAMADI || status == CRL_DOSYA_OKUNAMADI)
                            {
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_OCSP_VE_CRL_SORGUSU_YAPILAMADI;
                                return null;
                            }
                            else
                            {
                                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_CRL_SORGU_SONUCU_OLUMSUZ;
                                return null;
                            }
                        }
                    }
                    // Reached only after a link is accepted, so each accepted link's issuer goes
                    // into the values, while the signer's own certificate is never added here.
                    revValuesArr.Add(issuerCert);
                    Console.WriteLine("Adding issuer cert to values list");
                }

                // The four-argument overload receives the gathered certificates and revocation
                // entries, and a null result from it counts as a build failure.
                SignerInfo newSI = updateSignerInfoForESCXLong(sif, imzaSahibiSertifikasi, revValuesArr, ocspOrCrlResponses);
                if (newSI == null)
                {
                    escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ISLEM_SIRASINDA_HATA;
                    return null;
                }

                // Without counter signatures the updated signer directly replaces the main signer,
                // as in escxLongYapisiOlustur.
                if (!csAvailable)
                {
                    Asn1Encodable[] sdArr = new Asn1Encodable[] { newSI };
                    Asn1EncodableVector nw = new Asn1EncodableVector(sdArr);
                    DerSet set = new DerSet(nw);


                    SignedData nwSD = new SignedData(sd.DigestAlgorithms, sd.EncapContentInfo, sd.Certificates, sd.CRLs, set);

                    ContentInfo newCI = new ContentInfo(cInfo.ContentType, nwSD);

                    return newCI.GetDerEncoded();
                }
                else
                {
                    //
                    // the previous counter signatures will remain the same;
                    // so we need to edit distance by 1.
                    //

                    SignerInfo counterSignerinfo = newSI;

                    // Walks outward from the second-to-last counter signature to the first,
                    // wrapping the updated inner signer into each one. Example: for [c0, c1, c2],
                    // c2 becomes N2, then c1 with N2 gives N1, then c0 with N1 gives N0; with a
                    // single counter signature the loop does not run.
                    for (int i = counterSigArr.Length - 2; i >= 0; i--)
                    {
                        CmsSignedData tmpCmsSd = new CmsSignedData(counterSigArr[i]);
                        ContentInfo tmpCinfo = tmpCmsSd.ContentInfo;
                        Asn1InputStream tmpAsn1is = new Asn1InputStream(tmpCinfo.Content.GetDerEncoded());
                        Asn1Sequence tmpSeq = (Asn1Sequence)tmpAsn1is.ReadObject();
                        SignedData tmpSd = SignedData.GetInstance(tmpSeq);
                        DerSequence tmpDs = (DerSequence)tmpSd.SignerInfos[0];
                        SignerInfo tmpSif = new SignerInfo(tmpDs);

                        counterSignerinfo = updateCounterSignatureOnSignerInfo(tmpSif, counterSignerinfo);
                    }

                    // The main signer is read again from the original input so that the outermost
                    // rebuilt counter signature can be placed back onto it.
                    ContentInfo cInfoo = cmsSD.ContentInfo;
                    Asn1InputStream asn1iss = new Asn1InputStream(cInfoo.Content.GetDerEncoded());
                    Asn1Sequence seqq = (Asn1Sequence)asn1iss.ReadObject();
                    SignedData sdd = SignedData.GetInstance(seqq);
                    DerSequence dss = (DerSequence)sdd.SignerInfos[0];
                    SignerInfo siff = new SignerInfo(dss);

                    // After this step the new data sits on the deepest counter signature, with the
                    // main signer and the outer counter signatures rebuilt around it.
                    SignerInfo last = updateCounterSignatureOnSignerInfo(siff, counterSignerinfo);

                    Asn1Encodable[] sdArr = new Asn1Encodable[] { last };
                    Asn1EncodableVector nw = new Asn1EncodableVector(sdArr);
                    DerSet set = new DerSet(nw);

                    // As in the other branch, the main SignedData keeps its content, certificates
                    // and CRLs and gets a set with a single signer.
                    SignedData nwSD = new SignedData(sdd.DigestAlgorithms, sdd.EncapContentInfo, sdd.Certificates, sdd.CRLs, set);

                    ContentInfo newCI = new ContentInfo(cInfoo.ContentType, nwSD);

                    return newCI.GetDerEncoded();
                }

            }
            catch (Exception ex)
            {
                // Unlike escxLongYapisiOlustur, an unexpected exception here is logged and turned
                // into a null result with ESCXLONG_OLUSTURULMADI_ISLEM_SIRASINDA_HATA instead of
                // being rethrown.
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
                escxLongHataKodu = ESCXLONG_OLUSTURULMADI_ISLEM_SIRASINDA_HATA;
            }
            return null;
        }
    }
}
