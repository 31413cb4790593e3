using System;
using System.Collections;
using System.Text;
using System.Security.Cryptography;
using System.Collections.Generic;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.BC;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Kisa;
using Org.BouncyCastle.Asn1.Misc;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.Ntt;
using Org.BouncyCastle.Asn1.Oiw;
using Org.BouncyCastle.Asn1.TeleTrust;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.IO;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Math.EC;
using Org.BouncyCastle.Security.Certificates;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using Org.BouncyCastle.Cms;
using System.IO;
using System.Net;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Crypto.Paddings;
using Org.BouncyCastle.Crypto.Engines;
using KontrolIslemleri;

namespace ImzaDogrulamaKutuphanesi
{
    ///<summary>
    /// ZamanDamgasiNesnesi sınıfı elimizdeki imza/veri için zaman damgası işlemlerini bu sınıftaki metotlar yardımıyla yapar.
    /// </summary>
    public class ZamanDamgasiNesnesi
    {
        /// <summary>
        /// İmzaya zaman damgasının başarı ile eklendiğini belirten hata sabitidir.
        /// </summary>
        public const int ZAMAN_DAMGASI_EKLENDI = 0;
        /// <summary>
        /// İmzaya zaman damgasının eklenmesi işlemi sırasında süreçte imza okuma vb. işlemlerindeki hataları belirten hata sabit tanımdır.
        /// Sebebi imza dizisinin veri bütünlüğü/yapısı bozuk olmaktan ziyade CMS yapısını bilinmiyor olmasından/başka tür bir yapı kullanılmasından kaynaklı da olabilmektedir.
        /// </summary>
        public const int ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK = 1;
        /// <summary>
        /// Zaman damgasının verilmesi süreci sonrası elde edilen token'ın imzaya eklenmesi aşamasında hata oluştuğunu belirten hata sabitidir.
        /// </summary>
        public const int ZAMAN_DAMGASI_HATA_ISTEMCI_GENEL = 2;
        /// <summary>
        /// Zaman damgası sunucusu ile iletişim kurulamadığını belirten hata sabitidir.
        /// Bu esnada token'ın bulunduğu isteğin sunucudan ulaşılamadığı, sunucuya erişimde yetki hatası olduğu veya benzeri bağlantı işlemleri halinde oluğu hatadır.
        /// </summary>
        public const int ZAMAN_DAMGASI_HATA_BAGLANTI = 3;
        /// <summary>
        /// Zaman damgasının verilmesi süreci sonrası oluşan hatayı belirten hata sabitidir.
        /// Zaman damgası cevabının durumunun REDDETME, BEKLEME, UYARI BILDIRIMI veya İPTAL BİLDİRİMİ şeklinde dönmesi halinde bu hata verilmektedir.
        /// </summary>
        public const int ZAMAN_DAMGASI_HATA_REDDEDILDI = 4;
        /// <summary>
        /// Verilen zaman damgası tokeninin geçerli olduğunu belirten hata tanım sabitidir.
        /// </summary>
        public const int ZAMAN_DAMGASI_DOGRULAMA_GECERLI = 10;
        /// <summary>
        /// Verilen zaman damgası tokeninin kriptografik olarak geçersiz olduğunu belirten hata tanım sabitidir.
        /// </summary>
        public const int ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ = 11;
        /// <summary>
        /// Zaman damgası doğrulama işlemi sırasında tokende bir veya birden fazla sertifikaya ulaşılmaya çalışılırken bir problem olduğunu belirten hata tanım sabitidir.
        /// Zaman damgası tokeninde sertifikaya bakıldığının ardından ilgili sertifikanın hali hazırda sertifika olmaması ihtimaline karşı oluşacak hatayı belirtmektedir.
        /// </summary>
        public const int ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_BULUNAMADI = 12;
        /// <summary>
        /// Zaman damgası doğrulama işlemi sırasında tokendeki sertifikanın güvenilen kök sertifikalara göre zincir olarak doğrulanamadığı halde oluşan hatayı belirten hata tanım sabitidir.
        /// </summary>
        public const int ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_DOGRULANAMADI = 13;
        /// <summary>
        /// Zaman damgası doğrulama işlemi sırasında zaman damgasındaki sertifikaya bakıldığında zamanlamanın uymadığı, belirtilen tarihte sertifikanın o zamanda geçerli olmadığı durumlarda oluşan hatayı belirten hata tanım sabitidir.
        /// </summary>
        public const int ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA = 14;
        /// <summary>
        /// Zaman damgası doğrulama işlemi sırasında oluşan genel hatayı belirten hata tanım sabitidir.
        /// </summary>
        public const int ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU = 15;
        /// <summary>
        /// Zaman damgası doğrulama işlemi sırasında oluşan sertifika zinciri geçerliliğini belirten hata tanım sabitidir.
        /// Bu hata KontrolIslemleri kütüphanesinin zincir kontrol ve CRL sonuçlarından birisine göre aldığı sonuçlar belirterek çıkmakta olup hataya sebep olan durumdaki hata kod değeri 
        /// eshsZinciriDogrulamaHataDetayKoduAl() metodundan ve hatayı en anlaşılabilir şekilde çıktı metniyle eshsZinciriDogrulamaHataMesajiAl() metodundan elde edilmektedir.
        /// </summary>
        public const int ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_ESHS_ZINCIRI_GECERLI_DEGIL = 16;

        //Desteklenen hash algoritmaları
        /// <summary>
        /// Zaman damgası isteklerinde kullanılan özet fonksiyonlardan(hash fonksiyonlardan) SHA-1'i belirten OID değeridir.
        /// Bu belge tarihi itibariyle SHA-1 ile ilgili problemler bulunmaktadır.
        /// </summary>
        public const string SHA_1 = "1.3.14.3.2.26";
        /// <summary>
        /// Zaman damgası isteklerinde kullanılan özet fonksiyonlardan(hash fonksiyonlardan) SHA-224'ü belirten OID değeridir.
        /// </summary>
        public const string SHA_224 = "2.16.840.1.101.3.4.2.4";
        /// <summary>
        /// Zaman damgası isteklerinde kullanılan özet fonksiyonlardan(hash fonksiyonlardan) SHA-256'yı belirten OID değeridir.
        /// </summary>
        public const string SHA_256 = "2.16.840.1.101.3.4.2.1";
        /// <summary>
        /// Zaman damgası isteklerinde kullanılan özet fonksiyonlardan(hash fonksiyonlardan) SHA-384'ü belirten OID değeridir.
        /// </summary>
        public const string SHA_384 = "2.16.840.1.101.3.4.2.2";
        /// <summary>
        /// Zaman damgası isteklerinde kullanılan özet fonksiyonlardan(hash fonksiyonlardan) SHA-512'yi belirten OID değeridir.
        /// </summary>
        public const string SHA_512 = "2.16.840.1.101.3.4.2.3";
        /// <summary>
        /// Zaman damgası isteklerinde kullanılan özet fonksiyonlardan(hash fonksiyonlardan) Whirlpool'u belirten OID değeridir.
        /// </summary>
        public const string WHIRLPOOL = "1.0.10118.3.0.55";

        //'Zaman Damgası Cevabı Statusu'
        //0 GRANTED - değer 0
        private const int STATUS_GRANTED = 0;
        //1 GRANTED WITH MODS - değer 1
        private const int STATUS_GRANTED_WITH_MODS = 1;
        //2 REJECTION - değer 2
        private const int STATUS_REJECTION = 2;
        //3 WAITING - değer 3
        private const int STATUS_WAITING = 3;
        //4 REVOCATION WARNING - değer 4
        private const int STATUS_REVOCATION_WARNING = 4;
        //5 REVOCATION NOTIFICATION - değer 5
        private const int STATUS_REVOCATION_NOTIFICATION = 5;

        //KAMU SM İÇİN YAPILAN EK AYARLAR
        private const int KAMUSM_KEYGEN_ITERCOUNT = 100;//PBKDF2 iterasyon sayisi
        private const int KAMUSM_AES_KEY_SIZE_BITS = 256;
        private const string KAMUSM_TSREQ_POLICY = "2.16.792.1.2.1.1.5.7.3.1";

        private const string TIMESTAMP_ATTRIBUTE_ID = "1.2.840.113549.1.9.16.2.14";

        private int zdHataKodu = -1;

        private string tsReqHashAlgorithm = SHA_256;
        private ArrayList kokler;
        private bool onlineVerifyTsCertificate = true;

        private bool expect100Continue = true;
        private bool keepAlive = true;

        private string zincirDogrulamaInfo;
        private int zincirDogrulamaHataKodu;
        private Exception zincirDogrulamaException = null;

        public void setServiceProviderExpect100Continue(bool e100Continue)
        {
            expect100Continue = e100Continue;
        }

        public void setWebRequestKeepAlive(bool keepAlive)
        {
            this.keepAlive = keepAlive;
        }

        private KontrolIslemleri.ZincirKontrolSonucu sonOcspZincirKontrolSonucu;

        /// <summary>
        /// dizindenKokleriYukle() metodu verilen dizindeki tüm dosyalardan okunan sertifikaları zincir doğrulamasında güvenilen kök olarak kullanılacak sertifika listesine ekler.
        /// </summary>
        /// <param name="dizin">Okuma yapılması istenen kök ya da ara sertifikalarının bulunduğu dizinin çalışma ortamına göre tam dizin(path) yolu.</param>
        /// <returns>İşlemi gerçekleştirdiğini belirten bool turunde bir sonuç döndürür.</returns>
        public bool dizindenKokleriYukle(String dizin)
        {
            try
            {
                //Dizin icindeki butun dosyalari alalim.
                string[] dosyaListesi = Directory.GetFiles(dizin, "*", SearchOption.AllDirectories);
                //Kokleri saklamak icin bir array oluşturalım
                kokler = new ArrayList();
                X509CertificateParser x509CP = new X509CertificateParser();

                //Tüm dosyaları okuyup dosya bilgisinden sertifikalarımızı bulalım ve kökler listesine ekleyelim
                for (int i = 0; i < dosyaListesi.Length; i++)
                {
                    FileStream fs = new FileStream(dosyaListesi[i], FileMode.Open, FileAccess.Read);
                    Byte[] buffer = new byte[fs.Length];
                    fs.Read(buffer, 0, buffer.Length);
                    fs.Close();

                    X509Certificate koke = x509CP.ReadCertificate(buffer);
                    if (koke != null)
                    {
                        kokler.Add(koke);
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                return false;
            }
        }

        /// <summary>
        /// Zaman damgası isteği içinde belirtilen özet fonksiyonunu belirlemek için kullanılan metottur.
        /// Objenin tş istemlerini oluştururken kullanacağı özet fonksiyon 'tsReqHashAlgorithm' alanında tutulmakta olup varsayılan olarak SHA_256 değer tanımına göre çalışmaktadır.
        /// </summary>
        /// <param name="algorithmOid">Özet fonksiyonu temsil eden OID değerini programın kullanacağı şekilde belirtmek için kullanılan metod parametresidir. (snm: nesnem.zamanDamgasiIcinOzetAlgoritmasiBelirle("2.16.840.1.101.3.4.2.1")) </param>
        /// <returns>İşlemi gerçekleştirdiğini belirten bool turunde bir sonuç döndürür.</returns>
        public bool zamanDamgasiIcinOzetAlgoritmasiBelirle(String algorithmOid)
        {
            try
            {
                if (algorithmOid.Equals(ZamanDamgasiNesnesi.SHA_224) ||
                    algorithmOid.Equals(ZamanDamgasiNesnesi.SHA_256) ||
                    algorithmOid.Equals(ZamanDamgasiNesnesi.SHA_384) ||
                    algorithmOid.Equals(ZamanDamgasiNesnesi.SHA_512) ||
                    algorithmOid.Equals(ZamanDamgasiNesnesi.WHIRLPOOL))
                {
                    tsReqHashAlgorithm = algorithmOid;
                    return true;
                }
                else
                    return false;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Dosyaya ait zaman damgası isteme işlemini yapan metottur.
        /// </summary>
        /// <param name="dosyaAdi">Zaman damgası istemi yapılmak istenen dosyanın çalışma ortamına göre path bilgisi.</param>
        /// <param name="zdSunucuAdresi">Zaman damgası istemi yapılmak istenen sunucu adresi.</param>
        /// <param name="zdKullanici">Zaman damgası sunucusuna erişmek için kullanılacak kullanıcı bilgisi (kullanıcı adı) </param>
        /// <param name="zdParola">Zaman damgası sunucusuna erişmek için kullanılacak kullanıcının parola bilgisi.</param>
        /// <returns>İşlem başarılı olduğunda byte[] türünde zaman damgası sonucu (token), işlem başarısız olduğunda null türünde değer döner.</returns>
        public byte[] dosyaZamanDamgasiOlustur(String dosyaAdi, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                byte[] content = File.ReadAllBytes(dosyaAdi);

                //verilen dosyaya TS İsteği oluşturuyoruz
                return zamanDamgasiOlustur(content, zdSunucuAdresi, zdKullanici, zdParola);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// İmza byte dizisi parametresini okuyarak zaman damgası alma ve zaman damagasını var olan imzaya ekleme sonrası oluşan yeni imzayı döndüren metottur.
        /// İmza üzerinden zaman damgası almak "imzanınHashi" üzerinden zaman damgası alınmak sistmeiyle çalışır.
        /// </summary>
        /// <param name="imzaBytes">Byte array türünde imza.</param>
        /// <param name="zdSunucuAdresi">Zaman damgası istenilecek sunucu adresi.</param>
        /// <param name="zdKullanici">Zaman damgası için kullanılacak kullanıcı ismi (kullanıcı)</param>
        /// <param name="zdParola">Zaman damgası için kullanılacak kullanıcı parolası (parola)</param>
        /// <returns>İşlem başarılı olduğunda byte[] türünde imza, işlem başarısız olduğunda null türünde değer döner.</returns>
        public byte[] imzayaZamanDamgasiEkle(byte[] imzaBytes, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                CmsSignedData sunulanImzaCms = null;
                try
                {
                    sunulanImzaCms = new CmsSignedData(imzaBytes);
                }
                catch (Exception e)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK;
                    return null;
                }
                SignerInformationStore signers = sunulanImzaCms.GetSignerInfos();
                ArrayList signersList = (ArrayList)signers.GetSigners();
                if (signersList.Count == 0)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK;
                    return null;
                }
                SignerInformation signer = (SignerInformation)signersList[0];
                //signer objesine kendi zaman damgasini ekliyoruz.
                SignerInfo updatedSignerInfo = updateSignerInformationWithTimestamp(signer.ToSignerInfo(), zdSunucuAdresi, zdKullanici, zdParola);
                if (updatedSignerInfo == null)
                {
                    //zaman damgası konusunda hata olduğu için
                    return null;
                }

                //zaman damgasına sahip signerınfoyu bir DerSetin içine atalım, DerSet bir Asn1 yapısıdır
                Asn1Encodable[] asn1Encodables = new Asn1Encodable[1];
                asn1Encodables[0] = updatedSignerInfo;
                Asn1EncodableVector asn1EncodableVectors = new Asn1EncodableVector(asn1Encodables);
                DerSet derSet = new DerSet(asn1EncodableVectors);

                //orjinal imzadan content infoyu alalım
                ContentInfo contentInfo = sunulanImzaCms.ContentInfo;
                Asn1InputStream asn1InputStream = new Asn1InputStream(contentInfo.Content.GetDerEncoded());
                Asn1Sequence asn1Seq = (Asn1Sequence)asn1InputStream.ReadObject();
                SignedData signedData = SignedData.GetInstance(asn1Seq);
                SignedData sunulanImzaSignedData = new SignedData(
                signedData.DigestAlgorithms,
                signedData.EncapContentInfo,
                signedData.Certificates,
                signedData.CRLs,
                derSet);

                //yeni imzalanmis yapiyi olusturalim
                ContentInfo contentInfoDogrulama = new ContentInfo(contentInfo.ContentType, sunulanImzaSignedData);
                //ve der kodlanmis halini dondurelim
                return contentInfoDogrulama.GetDerEncoded();
            }
            catch (Exception e)
            {
                zdHataKodu = ZAMAN_DAMGASI_HATA_ISTEMCI_GENEL;
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// İmza byte dizisi parametresini okuyarak zaman damgası alma ve zaman damagasını var olan imzaya ekleme sonrası oluşan yeni imzayı döndüren metottur.
        /// İmza üzerinden zaman damgası almak "ilgiliSeriImzasınınHashi" (Zaman damgası eklenmek istenen son seri imza üzerinden) sistmeiyle çalışır.
        /// </summary>
        /// <param name="imzaBytes">Byte array türünde imza</param>
        /// <param name="zdSunucuAdresi">Zaman damgası istenilecek sunucu adresi.</param>
        /// <param name="zdKullanici">Zaman damgası için kullanılacak kullanıcı ismi (kullanıcı)</param>
        /// <param name="zdParola">Zaman damgası için kullanılacak kullanıcı parolası (parola)</param>
        /// <returns>İşlem başarılı olduğunda byte[] türünde imza, işlem başarısız olduğunda null türünde değer döner.</returns>
        public byte[] sonImzayaZamanDamgasiEkle(byte[] imzaBytes, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                CmsSignedData sunulanImzaCms = null;
                try
                {
                    sunulanImzaCms = new CmsSignedData(imzaBytes);
                }
                catch (Exception e)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK;
                    return null;
                }
                //sunulan imzadaki seri imzalari alalim
                byte[] sonImza = null;
                bool isSeriSignature = false;
                byte[][] serilerListesi = DogrulamaNesnesi.imzadanSeriImzalariAl(imzaBytes);
                if (serilerListesi.Length > 0)
                {
                    sonImza = serilerListesi[serilerListesi.Length - 1];
                    isSeriSignature = true;
                }
                else
                {
                    sonImza = imzaBytes;
                }
                CmsSignedData istenilenSignedDataOlacak = null;
                if (isSeriSignature)
                    istenilenSignedDataOlacak = new CmsSignedData(sonImza);
                else
                    istenilenSignedDataOlacak = sunulanImzaCms;

                SignerInformationStore signers = istenilenSignedDataOlacak.GetSignerInfos();
                ArrayList signersList = (ArrayList)signers.GetSigners();
                if (signersList.Count == 0)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK;
                    return null;
                }
                SignerInformation signer = (SignerInformation)signersList[0];

                //orjinal imzadan content infoyu alalim
                ContentInfo contentInfo = istenilenSignedDataOlacak.ContentInfo;
                Asn1InputStream asn1InputStream = new Asn1InputStream(contentInfo.Content.GetDerEncoded());
                Asn1Sequence asn1Seq = (Asn1Sequence)asn1InputStream.ReadObject();
                SignedData signedData = SignedData.GetInstance(asn1Seq);

                //signer objesine kendi zaman damgasini ekliyoruz.
                SignerInfo updatedSignerInfo = updateSignerInformationWithTimestamp(signer.ToSignerInfo(), zdSunucuAdresi, zdKullanici, zdParola);
                if (updatedSignerInfo == null)
                {
                    //zaman damgası konusunda hata olduğu için
                    return null;
                }

                if (!isSeriSignature)
                {
                    //zaman damgasýna sahip signerinfoyu bir DerSetin içine atalým, DerSet bir Asn1 yapýsýdýr
                    Asn1Encodable[] asn1Encodables = new Asn1Encodable[1];
                    asn1Encodables[0] = updatedSignerInfo;
                    Asn1EncodableVector asn1EncodableVectors = new Asn1EncodableVector(asn1Encodables);
                    DerSet derSet = new DerSet(asn1EncodableVectors);

                    SignedData sunulanImzaSignedData = new SignedData(
                                signedData.DigestAlgorithms,
                                signedData.EncapContentInfo,
                                signedData.Certificates,
                                signedData.CRLs,
                                derSet);

                    //yeni imzalanmis yapiyi olusturalim
                    ContentInfo contentInfoDogrulama = new ContentInfo(contentInfo.ContentType, sunulanImzaSignedData);
                    //ve der kodlanmis halini dondurelim
                    return contentInfoDogrulama.GetDerEncoded();
                }
                else
                {
                    //Son seri zaman damgalý imzanýn signerInfo degerini güncelliyoruz
                    SignerInfo temp = updatedSignerInfo;

                    //Öncekiler için seri imzanýn karþýt imza alanlarýný güncelleyerek sondan baþa doðru signerInfo güncelliyoruz.
                    for (int i = serilerListesi.Length - 2; i >= 0; i--)
                    {
                        CmsSignedData nowSigned = new CmsSignedData(serilerListesi[i]);
                        //orjinal imzadan content infoyu alalim
                        ContentInfo cntInfo = nowSigned.ContentInfo;
                        Asn1InputStream asnInput = new Asn1InputStream(cntInfo.Content.GetDerEncoded());
                        Asn1Sequence aSeq = (Asn1Sequence)asnInput.ReadObject();
                        SignedData sData = SignedData.GetInstance(aSeq);
                        DerSequence derseqObj = (DerSequence)sData.SignerInfos[0];
                        SignerInfo sInfo = new SignerInfo(derseqObj);

                        temp = this.updateCounterSignatureOnSignerInfo(sInfo, temp);
                    }

                    //sunulan signed data'da signer infoyu güncelliyoruz
                    //orjinal imzadan content infoyu alalim
                    ContentInfo cntInfoSunulan = sunulanImzaCms.ContentInfo;
                    Asn1InputStream asnInputSunulan = new Asn1InputStream(cntInfoSunulan.Content.GetDerEncoded());
                    Asn1Sequence aSeqSunulan = (Asn1Sequence)asnInputSunulan.ReadObject();
                    SignedData sDataSunulan = SignedData.GetInstance(aSeqSunulan);
                    DerSequence derseqObjSunulan = (DerSequence)sDataSunulan.SignerInfos[0];
                    SignerInfo sInfoSunulan = new SignerInfo(derseqObjSunulan);

                    SignerInfo sunulanUpdated = this.updateCounterSignatureOnSignerInfo(sInfoSunulan, temp);

                    //zaman damgasýna sahip signerınfoyu bir DerSetin içine atalým, DerSet bir Asn1 yapýsýdýr
                    Asn1Encodable[] asn1Encodables = new Asn1Encodable[1];
                    asn1Encodables[0] = sunulanUpdated;
                    Asn1EncodableVector asn1EncodableVectors = new Asn1EncodableVector(asn1Encodables);
                    DerSet derSet = new DerSet(asn1EncodableVectors);

                    SignedData sunulanImzaSignedData = new SignedData(
                                sDataSunulan.DigestAlgorithms,
                                sDataSunulan.EncapContentInfo,
                                sDataSunulan.Certificates,
                                sDataSunulan.CRLs,
                                derSet);

                    //yeni imzalanmis yapiyi olusturalim
                    ContentInfo contentInfoDogrulama = new ContentInfo(cntInfoSunulan.ContentType, sunulanImzaSignedData);
                    //ve der kodlanmis halini dondurelim
                    return contentInfoDogrulama.GetDerEncoded();
                }

            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// İmza byte dizisi parametresini okuyarak var olan tüm seri imzalara zaman damgası ekleme sonrası oluşan yeni imzayı döndüren metottur.
        /// Zaman damgası zaten bulunan imzalara yeni zaman damgası eklenmez.
        /// </summary>
        /// <param name="imzaBytes">Byte array türünde imza</param>
        /// <param name="zdSunucuAdresi">Zaman damgası istenilecek sunucu adresi.</param>
        /// <param name="zdKullanici">Zaman damgası için kullanılacak kullanıcı ismi (kullanıcı)</param>
        /// <param name="zdParola">Zaman damgası için kullanılacak kullanıcı parolası (parola)</param>
        /// <returns>İşlem başarılı olduğunda byte[] türünde imza, işlem başarısız olduğunda null türünde değer döner.</returns>
        public byte[] tumSeriImzalaraZamanDamgasiEkle(byte[] imzaBytes, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                CmsSignedData sunulanImzaCms = null;
                try
                {
                    sunulanImzaCms = new CmsSignedData(imzaBytes);
                }
                catch (Exception e)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK;
                    return null;
                }
                //sunulan imzadaki seri imzalari alalim
                byte[] sonImza = null;
                bool isSeriSignature = false;
                byte[][] serilerListesi = DogrulamaNesnesi.imzadanSeriImzalariAl(imzaBytes);
                if (serilerListesi.Length > 0)
                {
                    sonImza = serilerListesi[serilerListesi.Length - 1];
                    isSeriSignature = true;
                }
                else
                {
                    sonImza = imzaBytes;
                }
                CmsSignedData istenilenSignedDataOlacak = null;
                if (isSeriSignature)
                    istenilenSignedDataOlacak = new CmsSignedData(sonImza);
                else
                    istenilenSignedDataOlacak = sunulanImzaCms;

                SignerInformationStore signers = istenilenSignedDataOlacak.GetSignerInfos();
                ArrayList signersList = (ArrayList)signers.GetSigners();
                if (signersList.Count == 0)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK;
                    return null;
                }
                SignerInformation signer = (SignerInformation)signersList[0];

                //orjinal imzadan content infoyu alalim
                ContentInfo contentInfo = istenilenSignedDataOlacak.ContentInfo; ;
                Asn1InputStream asn1InputStream = new Asn1InputStream(contentInfo.Content.GetDerEncoded());
                Asn1Sequence asn1Seq = (Asn1Sequence)asn1InputStream.ReadObject();
                SignedData signedData = SignedData.GetInstance(asn1Seq);

                //signer objesine kendi zaman damgasini ekliyoruz.
                SignerInfo updatedSignerInfo = null;
                if (!imzadaZamanDamgasiVarMi(sonImza, -1))
                    updatedSignerInfo = updateSignerInformationWithTimestamp(signer.ToSignerInfo(), zdSunucuAdresi, zdKullanici, zdParola);
                else
                    updatedSignerInfo = signer.ToSignerInfo();

                if (updatedSignerInfo == null)
                {
                    //zaman damgası konusunda hata olduğu için
                    return null;
                }

                if (!isSeriSignature)
                {
                    //zaman damgasýna sahip signerinfoyu bir DerSetin içine atalým, DerSet bir Asn1 yapýsýdýr
                    Asn1Encodable[] asn1Encodables = new Asn1Encodable[1];
                    asn1Encodables[0] = updatedSignerInfo;
                    Asn1EncodableVector asn1EncodableVectors = new Asn1EncodableVector(asn1Encodables);
                    DerSet derSet = new DerSet(asn1EncodableVectors);

                    SignedData sunulanImzaSignedData = new SignedData(
                                signedData.DigestAlgorithms,
                                signedData.EncapContentInfo,
                                signedData.Certificates,
                                signedData.CRLs,
                                derSet);

                    //yeni imzalanmis yapiyi olusturalim
                    ContentInfo contentInfoDogrulama = new ContentInfo(contentInfo.ContentType, sunulanImzaSignedData);
                    //ve der kodlanmis halini dondurelim
                    return contentInfoDogrulama.GetDerEncoded();
                }
                else
                {
                    //Son seri zaman damgalý imzanýn signerInfo degerini güncelliyoruz
                    SignerInfo temp = updatedSignerInfo;

                    //Öncekiler için seri imzanýn unauthenticatedAttrib alanlarýna timestamp + karþýt imzalarý ekleme iþlemini yaparak sondan baþa doðru signerInfo güncelliyoruz.
                    for (int i = serilerListesi.Length - 2; i >= 0; i--)
                    {
                        CmsSignedData nowSigned = new CmsSignedData(serilerListesi[i]);
                        //orjinal imzadan content infoyu alalim
                        ContentInfo cntInfo = nowSigned.ContentInfo;
                        Asn1InputStream asnInput = new Asn1InputStream(cntInfo.Content.GetDerEncoded());
                        Asn1Sequence aSeq = (Asn1Sequence)asnInput.ReadObject();
                        SignedData sData = SignedData.GetInstance(aSeq);
                        DerSequence derseqObj = (DerSequence)sData.SignerInfos[0];
                        SignerInfo sInfo = new SignerInfo(derseqObj);

                        temp = this.updateCounterSignatureOnSignerInfo(sInfo, temp);
                        if (!imzadaZamanDamgasiVarMi(serilerListesi[i], i))
                        {
                            temp = this.updateSignerInformationWithTimestamp(temp, zdSunucuAdresi, zdKullanici, zdParola);
                            if (temp == null)
                            {
                                //zaman damgası konusunda hata olduğu için
                                return null;
                            }
                        }
                    }

                    //sunulan signed data'da signer infoyu güncelliyoruz
                    //orjinal imzadan content infoyu alalim
                    ContentInfo cntInfoSunulan = sunulanImzaCms.ContentInfo;
                    Asn1InputStream asnInputSunulan = new Asn1InputStream(cntInfoSunulan.Content.GetDerEncoded());
                    Asn1Sequence aSeqSunulan = (Asn1Sequence)asnInputSunulan.ReadObject();
                    SignedData sDataSunulan = SignedData.GetInstance(aSeqSunulan);
                    DerSequence derseqObjSunulan = (DerSequence)sDataSunulan.SignerInfos[0];
                    SignerInfo sInfoSunulan = new SignerInfo(derseqObjSunulan);

                    SignerInfo sunulanUpdated = this.updateCounterSignatureOnSignerInfo(sInfoSunulan, temp);
                    //signer objesine kendi zaman damgasini ekliyoruz.
                    //eger sunulan imzada zd varsa yeni bir zd atmaya gerek yok
                    if (!imzadaZamanDamgasiVarMi(imzaBytes, -1))
                        sunulanUpdated = updateSignerInformationWithTimestamp(sunulanUpdated, zdSunucuAdresi, zdKullanici, zdParola);

                    if (sunulanUpdated == null)
                    {
                        //zaman damgası konusunda hata olduğu için
                        return null;
                    }

                    //zaman damgasýna sahip signerınfoyu bir DerSetin içine atalým, DerSet bir Asn1 yapýsýdýr
                    Asn1Encodable[] asn1Encodables = new Asn1Encodable[1];
                    asn1Encodables[0] = sunulanUpdated;
                    Asn1EncodableVector asn1EncodableVectors = new Asn1EncodableVector(asn1Encodables);
                    DerSet derSet = new DerSet(asn1EncodableVectors);

                    SignedData sunulanImzaSignedData = new SignedData(
                                sDataSunulan.DigestAlgorithms,
                                sDataSunulan.EncapContentInfo,
                                sDataSunulan.Certificates,
                                sDataSunulan.CRLs,
                                derSet);

                    //yeni imzalanmis yapiyi olusturalim
                    ContentInfo contentInfoDogrulama = new ContentInfo(cntInfoSunulan.ContentType, sunulanImzaSignedData);
                    //ve der kodlanmis halini dondurelim
                    return contentInfoDogrulama.GetDerEncoded();
                }

            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// İmzada zaman damgası var mı yok mu kontrolünü yapan metottur.
        /// </summary>
        /// <param name="imzaBytes">Byte array türünde imza</param>
        /// <param name="index">Hata mesaj çıktılarında imzanın kaçıncı imza olduğu bilgisini görmek içindir. Sıra bilgisi yoksa -1 verilir.</param>
        /// <returns>İmzada zaman damgası var ise true, yok ise false olarak bool türünde işlem sonucu döner.</returns>
        private bool imzadaZamanDamgasiVarMi(byte[] imzaBytes, int index)
        {
            if (imzaBytes == null || imzaBytes.Length == 0)
                return false;

            try
            {
                imzadanZamanDamgasiOku(imzaBytes);
                if (index >= 0)
                    Console.WriteLine((index + 1) + ". imzada zaman damgasi bulunmakta");
                else
                    Console.WriteLine("Ilgili imzada zaman damgasi bulunmakta");
                return true;
            }
            catch (Exception e)
            {
                if (index >= 0)
                    Console.WriteLine((index + 1) + ". imzada zaman damgasi bulunmamakta");
                else
                    Console.WriteLine("Ilgili imzada zaman damgasi bulunmamakta");
            }
            return false;
        }

        /// <summary>
        /// Zaman damgası alırken eğer oluşursa hata kodunu döndüren metottur.
        /// Değer türü int'tir.
        /// Atanan değerlerin verdiği anlama 
        /// Hata kodu 0 ise başarıyla zaman damgası işlemi gerçekleşmiştir.
        /// Hata kodu >=1 ise bir şekilde veya bir yerde hata oluşmuştur, ön tanımlı tanımlamalar olarak
        /// ZAMAN_DAMGASI_HATA_IMZA_YAPISI_BOZUK (1) bilinmeyen bir imza okuma hatası,
        /// ZAMAN_DAMGASI_HATA_ISTEMCI_GENEL (2) bilinmeyen bir istemci hatası, 
        /// ZAMAN_DAMGASI_HATA_BAGLANTI (3) sunucuya erişilemiyor, 
        /// ZAMAN_DAMGASI_HATA_REDDEDILDI (4) istenilen zaman damgası sunucuya erişildi ama cevap REDDETME, BEKLEME, UYARI BILDIRIMI veya İPTAL BİLDİRİMİ şeklinde dönmesi durumunda ortaya çıkmaktadır.
        /// </summary>
        /// <returns>Son işlemin hata kodu.</returns>
        public int zamanDamgasiIslemiHataKoduAl()
        {
            return zdHataKodu;
        }

        /// <summary>
        /// Zaman damgası tokenini içeren imzayı okuyup, zaman damgasındaki zamanı DateTime türüne dönüştüren metottur.
        /// </summary>
        /// <param name="imzaBytes">Byte array türünde imza</param>
        /// <returns>İmzadaki zaman damgası var ise DateTime türü döner, zaman damgası yok ise MissingFieldException fırlatır.</returns>
        public DateTime imzadanZamanDamgasiOku(byte[] imzaBytes)
        {
            try
            {
                CmsSignedData imzaCms = new CmsSignedData(imzaBytes);

                //orjinal imzadan content infoyu alalim
                ContentInfo contentInfo = imzaCms.ContentInfo;
                Asn1InputStream asn1InputStream = new Asn1InputStream(contentInfo.Content.GetDerEncoded());
                Asn1Sequence asn1Seq = (Asn1Sequence)asn1InputStream.ReadObject();
                SignedData signedData = SignedData.GetInstance(asn1Seq);
                DerSequence derseqObj = (DerSequence)signedData.SignerInfos[0];
                SignerInfo signerInfoObj = new SignerInfo(derseqObj);

                //dogrulanmamis attributelari alalim
                DerSet unauthAttrs = (DerSet)signerInfoObj.UnauthenticatedAttributes;
                if (unauthAttrs != null) foreach (DerSequence o in unauthAttrs)
                {
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthAttr = new Org.BouncyCastle.Asn1.Cms.Attribute(o);

                    //dogrulanmamis attr'ler icerisinden zaman damgasý tokenýný bulalým
                    if (unauthAttr.AttrType.Id.Equals(TIMESTAMP_ATTRIBUTE_ID))
                    {
                        DerSequence zdTSSeq = (DerSequence)unauthAttr.AttrValues[0];
                        ContentInfo tsTokenCI = ContentInfo.GetInstance(zdTSSeq);

                        TimeStampToken tst = new TimeStampToken(tsTokenCI);
                        return tst.TimeStampInfo.GenTime;
                    }
                }

                throw new MissingFieldException("Imzada zaman damgasi bulunmuyor");
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Zaman damgasını içerdiğine inanılan imzayı okuyup zaman damgası bilgilerini dönen metottur.
        /// </summary>
        /// <param name="imzaBytes">Byte array türünde imza</param>
        /// <returns>İmzadaki zaman damgası varsa ZamanDamgasiBilgileri türünde değer döner, zaman damgası yok ise MissingFieldException fırlatır.</returns>
        public ZamanDamgasiBilgileri imzaZamanDamgasiBilgisiAl(byte[] imzaBytes)
        {
            try
            {
                CmsSignedData imzaCms = new CmsSignedData(imzaBytes);

                //orjinal imzadan content infoyu alalim
                ContentInfo contentInfo = imzaCms.ContentInfo;
                Asn1InputStream asn1InputStream = new Asn1InputStream(contentInfo.Content.GetDerEncoded());
                Asn1Sequence asn1Seq = (Asn1Sequence)asn1InputStream.ReadObject();
                SignedData signedData = SignedData.GetInstance(asn1Seq);
                DerSequence derseqObj = (DerSequence)signedData.SignerInfos[0];
                SignerInfo signerInfoObj = new SignerInfo(derseqObj);

                //dogrulanmamis attributelari alalim
                DerSet unauthAttrs = (DerSet)signerInfoObj.UnauthenticatedAttributes;
                if (unauthAttrs != null) foreach (DerSequence o in unauthAttrs)
                {
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthAttr = new Org.BouncyCastle.Asn1.Cms.Attribute(o);

                    //dogrulanmamis attr'ler icerisinden zaman damgası tokenýný bulalým
                    if (unauthAttr.AttrType.Id.Equals(TIMESTAMP_ATTRIBUTE_ID))
                    {
                        DerSequence zdTSSeq = (DerSequence)unauthAttr.AttrValues[0];

                        byte[] tsToken2Bytes = zdTSSeq.GetDerEncoded();

                        ContentInfo tsTokenCI = ContentInfo.GetInstance(zdTSSeq);

                        TimeStampToken tst = new TimeStampToken(tsTokenCI);

                        X509Certificate certFTS = zamanDamgasindanSertifikaOku(tsToken2Bytes);

                        string fullName = (string)certFTS.SubjectDN.GetValues(X509Name.CN)[0];

                        return new ZamanDamgasiBilgileri(fullName, tst.TimeStampInfo.GenTime, certFTS);
                    }
                }

                throw new MissingFieldException("Imzada zaman damgasi bulunmuyor");

            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Zaman damgasını içerdiğine inanılan imza üzerinden zaman damgasının doğrulaması yapan metottur.
        /// </summary>
        /// <param name="imzaBytes">Byte array türünde imza</param>
        /// <returns>İşlem başarılı olduğunda ZAMAN_DAMGASI_DOGRULAMA_GECERLI değeri döner. Geçersiz ise ilgili hata kodunu döner.</returns>
        public int imzaZamanDamgasiDogrula(byte[] imzaBytes)
        {
            try
            {
                zincirDogrulamaInfo = "";
                zincirDogrulamaHataKodu = ZAMAN_DAMGASI_DOGRULAMA_GECERLI;
                zdHataKodu = ZAMAN_DAMGASI_DOGRULAMA_GECERLI;
                CmsSignedData imzaCms = new CmsSignedData(imzaBytes);

                //orjinal imzadan content infoyu alalim
                ContentInfo contentInfo = imzaCms.ContentInfo;
                Asn1InputStream asn1InputStream = new Asn1InputStream(contentInfo.Content.GetDerEncoded());
                Asn1Sequence asn1Seq = (Asn1Sequence)asn1InputStream.ReadObject();
                SignedData signedData = SignedData.GetInstance(asn1Seq);
                DerSequence derseqObj = (DerSequence)signedData.SignerInfos[0];
                SignerInfo signerInfoObj = new SignerInfo(derseqObj);

                //dogrulanmamis attributelari alalým
                DerSet unauthAttrs = (DerSet)signerInfoObj.UnauthenticatedAttributes;
                if (unauthAttrs != null) foreach (DerSequence o in unauthAttrs)
                {
                    Org.BouncyCastle.Asn1.Cms.Attribute unauthAttr = new Org.BouncyCastle.Asn1.Cms.Attribute(o);

                    //dogrulanmamis attr'ler icerisinden zaman damgasý tokenýný bulalým
                    if (unauthAttr.AttrType.Id.Equals(TIMESTAMP_ATTRIBUTE_ID))
                    {
                        DerSequence zdTSSeq = (DerSequence)unauthAttr.AttrValues[0];

                        byte[] tsTokenBytes = zdTSSeq.GetDerEncoded();
                        byte[] sigValueBytes = signerInfoObj.EncryptedDigest.GetOctets();

                        //dogrular
                        int sonuc = zamanDamgasiTokenDogrula(tsTokenBytes, sigValueBytes);
                        if (sonuc != ZAMAN_DAMGASI_DOGRULAMA_GECERLI)
                            return sonuc;

                        //zaman damgasindan sertifikayi okuyalim
                        X509Certificate tsCert = zamanDamgasindanSertifikaOku(tsTokenBytes);

                        if (tsCert == null)
                            return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_BULUNAMADI;

                        //tokenda yer alan CRL'leri okuyabilmek icin signed data'yi alalim
                        CmsSignedData tsTokenCMS = new CmsSignedData(tsTokenBytes);
                        ContentInfo tsTokenCI = tsTokenCMS.ContentInfo;
                        Asn1InputStream tsTokenASN1 = new Asn1InputStream(tsTokenCI.Content.GetDerEncoded());
                        Asn1Sequence tsTokenSeq = (Asn1Sequence)tsTokenASN1.ReadObject();
                        SignedData tsTokenSignedData = SignedData.GetInstance(tsTokenSeq);

                        //sertifika zincirini dogrulayalim ve olusturalim (zaman damgasi icindeki sertifikaya dayanarak)
                        SertifikaZincirIslemleri zincir = new SertifikaZincirIslemleri();
                        ZincirKontrolSonucu zkSonuc = zincir.zincirDogrulaVeOlustur(tsCert, this.kokler);

                        if (zkSonuc.dogrulamaSonucuAl() != 0)
                        {
                            zincirDogrulamaInfo = zkSonuc.dogrulamaSonucMesajiAl();
                            return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_DOGRULANAMADI;
                        }

                        ArrayList xList = zkSonuc.kokleBaslayanZincirAl();
                        Console.WriteLine("ZD zincir boyutu = " + xList.Count);

                        DateTime timestampTime = imzadanZamanDamgasiOku(imzaBytes);

                        //CRL-TIME -> zincirin zaman damgasi zamanindaki iptal durumuna bakma
                        if (tsTokenSignedData.CRLs == null || tsTokenSignedData.CRLs.Count == 0)
                        {
                            OCSPIslemleri ocspIslemleri = new OCSPIslemleri();
                            //gecerli eshs kokunden olusturulan sertifikalari cevap sertifikasi olarak eshs ocsp ile kontrol etmeye hazirlayalim
                            ocspIslemleri.eshsSertifikaListesiYukle(kokler);
                            //ocsp cevap sertifikasi online olarak kontrol edilsin
                            ocspIslemleri.setCevapSertifikasiCevrimiciKontrol(true);

                            for (int i = xList.Count - 1; i >= 0; i--)
                            {
                                ocspIslemleri.reset();
                                int zincirSonuc;
                                if (i > 0)
                                    zincirSonuc = ocspIslemleri.sertifikaOCSPSorgusuYap((X509Certificate)xList[i], (X509Certificate)xList[i - 1], timestampTime);
                                else
                                    zincirSonuc = ocspIslemleri.sertifikaOCSPSorgusuYap((X509Certificate)xList[i], (X509Certificate)xList[i], timestampTime);

                                if (zincirSonuc == DogrulamaNesnesi.OCSP_ADRESI_BULUNAMADI || zincirSonuc == DogrulamaNesnesi.OCSP_BAGLANTISI_KURULAMADI)
                                {
                                    CRLIslemleri crlIslemleri = new CRLIslemleri();
                                    int crlSonuc;

                                    //zincirin kokunde sertifika kendi kendisinin vereni olarak kontrol edilir
                                    if (i > 0)
                                        crlSonuc = crlIslemleri.sertifikaCrlKontroluYap((X509Certificate)xList[i], (X509Certificate)xList[i - 1], timestampTime);
                                    else
                                        crlSonuc = crlIslemleri.sertifikaCrlKontroluYap((X509Certificate)xList[i], (X509Certificate)xList[i], timestampTime);

                                    if (crlSonuc == DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI || (crlSonuc == 121 && i == 0))
                                        {
                                        continue;
                                    }
                                    else
                                    {
                                        zincirDogrulamaHataKodu = crlSonuc;
                                        zincirDogrulamaInfo = getMessageForRevocationCheckResult(crlSonuc, (X509Certificate)xList[i]);
                                        return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_ESHS_ZINCIRI_GECERLI_DEGIL;
                                    }
                                }
                                else if (zincirSonuc != DogrulamaNesnesi.OCSP_SERTIFIKA_GECERLI)
                                {
                                    Console.WriteLine("ocsp sonuc = " + zincirSonuc);
                                    zincirDogrulamaHataKodu = zincirSonuc;
                                    sonOcspZincirKontrolSonucu = ocspIslemleri.sonZincirKontrolSonucuAl();
                                    zincirDogrulamaInfo = getMessageForRevocationCheckResult(zincirSonuc, (X509Certificate)xList[i]);
                                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_ESHS_ZINCIRI_GECERLI_DEGIL;
                                }
                            }
                        }
                        else
                        {
                            Asn1Set crlList = tsTokenSignedData.CRLs;
                            ArrayList xCrlList = new ArrayList();
                            for (int i = 0; i < crlList.Count; i++)
                            {
                                byte[] byteArrayCRL = crlList[i].GetDerEncoded();
                                Asn1InputStream asn1InputStreamCRL = new Asn1InputStream(byteArrayCRL);
                                Asn1Sequence asn1SeqCRL = (Asn1Sequence)asn1InputStreamCRL.ReadObject();

                                CertificateList x509CL = CertificateList.GetInstance(asn1SeqCRL);
                                xCrlList.Add(x509CL);
                            }

                            CRLIslemleri crlIslemleri = new CRLIslemleri();
                            for (int i = xList.Count - 1; i >= 1; i--)
                            {
                                int result = DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI;

                                CertificateList verilenCL = crlIslemleri.findCrlIssuedBy(xCrlList, (X509Certificate)xList[i - 1]);

                                if (verilenCL != null)
                                {
                                    result = crlIslemleri.verilenCrlIleKontrolYap(verilenCL.GetDerEncoded(), (X509Certificate)xList[i], (X509Certificate)xList[i - 1], timestampTime);
                                }
                                if (result != DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI)
                                {
                                    zincirDogrulamaHataKodu = result;
                                    zincirDogrulamaInfo = getMessageForRevocationCheckResult(result, (X509Certificate)xList[i]);
                                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_ESHS_ZINCIRI_GECERLI_DEGIL;
                                }
                            }
                        }
                        return ZAMAN_DAMGASI_DOGRULAMA_GECERLI;
                    }
                }

                throw new MissingFieldException("Imzada zaman damgasi bulunmuyor");
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public int eshsZinciriDogrulamaHataDetayKoduAl()
        {
            return zincirDogrulamaHataKodu;
        }

        public string eshsZinciriDogrulamaHataMesajiAl()
        {
            return zincirDogrulamaInfo;
        }

        /// <summary>
        /// Byte dizisi olarak verilen veri için TSS'ye zaman damgası isteği yapan ve zaman damgası tokeni dönen metottur.
        /// </summary>
        /// <param name="orijinalVeri">Seçili özet algoritmasıyla özetlenip zaman damgası talep edilecek veri.</param>
        /// <param name="zdSunucuAdresi">Zaman damgası istenilecek sunucu adresi.</param>
        /// <param name="zdKullanici">Zaman damgası için kullanılacak kullanıcı ismi (kullanıcı)</param>
        /// <param name="zdParola">Zaman damgası için kullanılacak kullanıcı parolası (parola)</param>
        /// <returns>İşlem başarılı olduğunda zaman damgası tokenı byte[] türünde, işlem başarısız olduğunda null türünde değer döner.</returns>
        public byte[] zamanDamgasiOlustur(byte[] orijinalVeri, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                //orjinal veri bizim icin hashlenmali
                Org.BouncyCastle.Crypto.IDigest sigValueHashAlg = DogrulamaNesnesi.getDigestObjectForObjectId(this.tsReqHashAlgorithm);

                sigValueHashAlg.BlockUpdate(orijinalVeri, 0, orijinalVeri.Length);
                byte[] hashedSigVal = new byte[sigValueHashAlg.GetDigestSize()];
                sigValueHashAlg.DoFinal(hashedSigVal, 0);


                SecureRandom rnd = new SecureRandom();
                byte[] nonceBytes = new byte[128 / 8];
                rnd.NextBytes(nonceBytes);
                Org.BouncyCastle.Math.BigInteger nonce = new Org.BouncyCastle.Math.BigInteger(nonceBytes);
                if (nonce.CompareTo(Org.BouncyCastle.Math.BigInteger.Zero) < 0)
                {
                    nonce = nonce.Negate();
                }

                TimeStampRequestGenerator tspRequestGenerator = new TimeStampRequestGenerator();
                byte[] TspResponseByte = null;

                if (zdSunucuAdresi.ToLower().Contains("kamusm"))
                {
                    tspRequestGenerator.SetCertReq(true);
                    tspRequestGenerator.SetReqPolicy(KAMUSM_TSREQ_POLICY);
                    TimeStampRequest TspRequest = tspRequestGenerator.Generate(this.tsReqHashAlgorithm, hashedSigVal, nonce);
                    //byte derleri yapip http uzerinden istek gonderelim
                    byte[] tsrReqByte = TspRequest.GetEncoded();
                    TspResponseByte = getTSARespViaHTTPFromKamuSM(zdSunucuAdresi, zdKullanici, zdParola, tsrReqByte, hashedSigVal, this.expect100Continue, this.keepAlive);
                }
                else
                {
                    TimeStampRequest TspRequest = tspRequestGenerator.Generate(this.tsReqHashAlgorithm, hashedSigVal, nonce);
                    //byte derleri yapip http uzerinden istek gonderelim
                    byte[] tsrReqByte = TspRequest.GetEncoded();
                    TspResponseByte = getTSARespViaHTTP(zdSunucuAdresi, zdKullanici, zdParola, tsrReqByte, this.expect100Continue, this.keepAlive);

                }

                if (TspResponseByte == null)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_BAGLANTI;
                    return null;
                }

                //bytedan timestamp response uretelim
                TimeStampResponse tsrResponse = new TimeStampResponse(TspResponseByte);
                if (tsrResponse.Status == STATUS_GRANTED || tsrResponse.Status == STATUS_GRANTED_WITH_MODS)
                {
                    Console.WriteLine("Timestamp received OK");
                    zdHataKodu = ZAMAN_DAMGASI_EKLENDI;
                }
                else if (tsrResponse.Status == STATUS_REJECTION || tsrResponse.Status == STATUS_WAITING || tsrResponse.Status == STATUS_REVOCATION_WARNING || tsrResponse.Status == STATUS_REVOCATION_NOTIFICATION)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_REDDEDILDI;
                    return null;
                }

                return tsrResponse.TimeStampToken.ToCmsSignedData().ContentInfo.GetDerEncoded();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Byte dizisi olarak verilen, özet fonksiyon değeri belirlenmiş ve oluşturulmuş özet üzerinden zaman damgası isteği yapan ve zaman damgası tokeni dönen metottur.
        /// Örnek olarak verilen orijinal içerik uzunluğu ile elde edilen özet değeri çok daha az olduğundan 100mb lık bir içerik göndermek yerine oluşan özet değerini zaman damgası üretilmesi için göndermek daha uygundur.
        /// </summary>
        /// <param name="ozetAlgoritmasi">Özetin oluşturulduğu özet fonksiyonun OID değeri. (snm: AlgoritmalarSinifi.ALGO_SHA256_OID)</param>
        /// <param name="orijinalVeriOzeti">Özet algoritması ile özetlenmiş zamandamgası istenmek istenen verinin özet çıktısı olan metot parametresidir.</param>
        /// <param name="zdSunucuAdresi">Zaman damgası istenilecek sunucu adresi.</param>
        /// <param name="zdKullanici">Zaman damgası için kullanılacak kullanıcı ismi (kullanıcı)</param>
        /// <param name="zdParola">Zaman damgası için kullanılacak kullanıcı parolası (parola)</param>
        /// <returns>İşlem başarılı olduğunda zaman damgası tokenı byte[] türünde, işlem başarısız olduğunda null türünde değer döner.</returns>
        public byte[] zamanDamgasiOlusturHazirOzetKullan(String ozetAlgoritmasi, byte[] orijinalVeriOzeti, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                SecureRandom rnd = new SecureRandom();
                byte[] nonceBytes = new byte[128 / 8];
                rnd.NextBytes(nonceBytes);
                Org.BouncyCastle.Math.BigInteger nonce = new Org.BouncyCastle.Math.BigInteger(nonceBytes);
                if (nonce.CompareTo(Org.BouncyCastle.Math.BigInteger.Zero) < 0)
                {
                    nonce = nonce.Negate();
                }

                TimeStampRequestGenerator tspRequestGenerator = new TimeStampRequestGenerator();
                byte[] TspResponseByte = null;
                if (zdSunucuAdresi.ToLower().Contains("kamusm"))
                {
                    tspRequestGenerator.SetCertReq(true);
                    tspRequestGenerator.SetReqPolicy(KAMUSM_TSREQ_POLICY);
                    TimeStampRequest TspRequest = tspRequestGenerator.Generate(ozetAlgoritmasi, orijinalVeriOzeti, nonce);
                    //byte derleri yapip http uzerinden istek gonderelim
                    byte[] tsrReqByte = TspRequest.GetEncoded();
                    TspResponseByte = getTSARespViaHTTPFromKamuSM(zdSunucuAdresi, zdKullanici, zdParola, tsrReqByte, orijinalVeriOzeti, this.expect100Continue, this.keepAlive);
                }
                else
                {
                    TimeStampRequest TspRequest = tspRequestGenerator.Generate(ozetAlgoritmasi, orijinalVeriOzeti, nonce);
                    //byte derleri yapip http uzerinden istek gonderelim
                    byte[] tsrReqByte = TspRequest.GetEncoded();
                    TspResponseByte = getTSARespViaHTTP(zdSunucuAdresi, zdKullanici, zdParola, tsrReqByte, this.expect100Continue, this.keepAlive);

                }

                if (TspResponseByte == null)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_BAGLANTI;
                    return null;
                }

                //bytedan timestamp response uretelim
                TimeStampResponse tsrResponse = new TimeStampResponse(TspResponseByte);
                if (tsrResponse.Status == STATUS_GRANTED || tsrResponse.Status == STATUS_GRANTED_WITH_MODS)
                {
                    Console.WriteLine("Timestamp received OK");
                    zdHataKodu = ZAMAN_DAMGASI_EKLENDI;
                }
                else if (tsrResponse.Status == STATUS_REJECTION || tsrResponse.Status == STATUS_WAITING || tsrResponse.Status == STATUS_REVOCATION_WARNING || tsrResponse.Status == STATUS_REVOCATION_NOTIFICATION)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_REDDEDILDI;
                    return null;
                }

                return tsrResponse.TimeStampToken.ToCmsSignedData().ContentInfo.GetDerEncoded();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// zamanDamgasiDogrula metodu veri ve bu veri için alınmış zaman damgası verilerek zaman damgasının doğrulanmasını sağlar. 
        /// </summary>
        /// <param name="orijinalVeri">Zaman damgası ile doğrulanmak istenen özgün veri.</param>
        /// <param name="zamanDamgasiVerisi">İstenilen veriye ait (orijinalVeri) alınmış zaman damgası verisi.</param>
        /// <returns>Başarılı ise ZAMAN_DAMGASI_DOGRULAMA_GECERLI, değil ise ilgili hata kodunu döner.</returns>
        public int zamanDamgasiDogrula(byte[] orijinalVeri, byte[] zamanDamgasiVerisi)
        {
            try
            {
                //kriptografik olarak dogrulayalim
                int dogSonuc = zamanDamgasiTokenDogrula(zamanDamgasiVerisi, orijinalVeri);
                if (dogSonuc != ZAMAN_DAMGASI_DOGRULAMA_GECERLI)
                    return dogSonuc;

                //zaman damgasindan sertifikayi alalim
                X509Certificate tsCert = zamanDamgasindanSertifikaOku(zamanDamgasiVerisi);
                if (tsCert == null)
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_BULUNAMADI;

                //dogrulayalim
                ArrayList xList = new ArrayList();
                xList.Add(tsCert);

                //kokler listesinden verenleri zincire ekleyelim
                xList = addIssuersInStoreToX509CertChain(xList);
                if (xList == null)
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_DOGRULANAMADI;
                }

                Console.WriteLine("ZD zincir boyutu = " + xList.Count);
                return ZAMAN_DAMGASI_DOGRULAMA_GECERLI;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
            }
        }

        /// <summary>
        /// zamanDamgasiDogrulaHazirOzetKullan metodu verinin özeti ve bu özet için alınmış zaman damgası verilerek zaman damgasının doğrulanmasını sağlar. 
        /// </summary>
        /// <param name="orijinalVeriOzeti">Zaman damgası ile doğrulanmak istenen özgün verinin özetlenmiş hali.</param>
        /// <param name="zamanDamgasiVerisi">İstenilen veriye ait (orijinalVeri) alınmış zaman damgası verisi.</param>
        /// <returns>Başarılı ise ZAMAN_DAMGASI_DOGRULAMA_GECERLI, değil ise ilgili hata kodunu döner.</returns>
        public int zamanDamgasiDogrulaHazirOzetKullan(byte[] orijinalVeriOzeti, byte[] zamanDamgasiVerisi)
        {
            try
            {
                //kriptografik olarak dogrulayalim
                int dogSonuc = zamanDamgasiTokenDogrulaHazirOzetKullan(zamanDamgasiVerisi, orijinalVeriOzeti);
                if (dogSonuc != ZAMAN_DAMGASI_DOGRULAMA_GECERLI)
                    return dogSonuc;

                //zaman damgasindan sertifikayi alalim
                X509Certificate tsCert = zamanDamgasindanSertifikaOku(zamanDamgasiVerisi);
                if (tsCert == null)
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_BULUNAMADI;

                SertifikaZincirIslemleri zincirIslemleri = new SertifikaZincirIslemleri();
                ZincirKontrolSonucu zincirSonuc = zincirIslemleri.zincirDogrulaVeOlustur(tsCert, kokler);
                if (zincirSonuc.dogrulamaSonucuAl() == 0)
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_GECERLI;
                }
                else
                {
                    zincirDogrulamaInfo = zincirSonuc.dogrulamaSonucMesajiAl();
                    zincirDogrulamaHataKodu = zincirSonuc.dogrulamaSonucuAl();
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_DOGRULANAMADI;
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
            }
        }

        /// <summary>
        /// dosyaZamanDamgasiDogrula metodu dosya yolu parametresini okuyarak dosyanın içeriği ile verilen zaman damgasının doğrulanmasını sağlar. 
        /// Dosya içeriğini okuyup zamanDamgasiDogrula() metoduna verir.
        /// </summary>
        /// <param name="dosyaAdi">Zaman damgası ile doğrulanmak istenen özgün verinin çalışma ortamına göre tam path bilgisi.</param>
        /// <param name="zamanDamgasiVerisi">İstenilen veriye ait (orijinalVeri) alınmış zaman damgası verisi.</param>
        /// <returns>Başarılı ise ZAMAN_DAMGASI_DOGRULAMA_GECERLI, değil ise ilgili hata kodunu döner.</returns>
        public int dosyaZamanDamgasiDogrula(String dosyaAdi, byte[] zamanDamgasiVerisi)
        {
            try
            {
                byte[] orijinalVeri = File.ReadAllBytes(dosyaAdi);

                return zamanDamgasiDogrula(orijinalVeri, zamanDamgasiVerisi);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
            }
        }

        /// <summary>
        /// Zaman damgası tokeninden zaman damgası bilgilerini getirir.
        /// </summary>
        /// <param name="zamanDamgasiVerisi">Byte array türünde zaman damgası </param>
        /// <returns>Zaman damgası bilgilerini ZamanDamgasiBilgileri türünde döner, hata halinde null.</returns>
        public ZamanDamgasiBilgileri zamanDamgasiBilgileriniAl(byte[] zamanDamgasiVerisi)
        {
            try
            {
                Asn1InputStream bIn = new Asn1InputStream(zamanDamgasiVerisi);
                Asn1Sequence obj = (Asn1Sequence)bIn.ReadObject();
                ContentInfo contentInfoObject = ContentInfo.GetInstance(obj);
                TimeStampToken tst = new TimeStampToken(contentInfoObject);

                //zaman damgasindan sertifikayi alalim
                X509Certificate tsCert = zamanDamgasindanSertifikaOku(zamanDamgasiVerisi);

                string fullName = (string)tsCert.SubjectDN.GetValues(new DerObjectIdentifier("2.5.4.3"))[0];

                return new ZamanDamgasiBilgileri(fullName, tst.TimeStampInfo.GenTime, tsCert);
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }
        #region Private Methodlar

        /// <summary>
        /// Zaman damgası tokeni içerisinden imzalayan sertifikanın okunmasını sağlayan metottur.
        /// </summary>
        /// <param name="tsTokenBytes">Byte array türünde gönderilen zaman damgası tokeni</param>
        /// <returns>Token içinden okunan X509Certificate sertifikası, bulunamazsa null.</returns>
        protected internal X509Certificate zamanDamgasindanSertifikaOku(byte[] tsTokenBytes)
        {
            try
            {
                CmsSignedData imzaCms = new CmsSignedData(tsTokenBytes);
                SignerInformationStore signers = imzaCms.GetSignerInfos();
                ArrayList signersList = (ArrayList)signers.GetSigners();
                if (signersList.Count == 0)
                {
                    return null;
                }
                SignerInformation signer = (SignerInformation)signersList[0];

                IX509Store x509Certs = imzaCms.GetCertificates("COLLECTION");

                ICollection certCollection = x509Certs.GetMatches(signer.SignerID);
                IEnumerator certIt = certCollection.GetEnumerator();

                if (certIt.MoveNext())
                {
                    X509Certificate certFTS = (X509Certificate)certIt.Current;
                    return certFTS;

                }
                else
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
        /// Zaman damgası tokenindeki imzalayanın özet algoritmasını okuyan metottur.
        /// </summary>
        /// <param name="tsTokenBytes">Byte array türünde gönderilen zaman damgası tokeni</param>
        /// <returns>Digest hash algoritma OID'i olarak string döner</returns>
        protected internal string zamanDamgasindanOzetAlgoritmasiOku(byte[] tsTokenBytes)
        {
            try
            {
                CmsSignedData imzaCms = new CmsSignedData(tsTokenBytes);
                SignerInformationStore signers = imzaCms.GetSignerInfos();
                ArrayList signersList = (ArrayList)signers.GetSigners();
                if (signersList.Count == 0)
                {
                    return null;
                }
                SignerInformation signer = (SignerInformation)signersList[0];
                return signer.DigestAlgOid;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Zaman damgası tokenindeki message imprint özet algoritmasını okuyan metottur.
        /// </summary>
        /// <param name="tsTokenBytes">Byte array türünde gönderilen zaman damgası tokeni</param>
        /// <returns>Message imprint hash algoritma OID'i olarak string döner</returns>
        protected internal string zamanDamgasindanMessageImprintAlgoritmasiOku(byte[] tsTokenBytes)
        {
            try
            {
                CmsSignedData imzaCms = new CmsSignedData(tsTokenBytes);
                TimeStampToken tst = new TimeStampToken(imzaCms);

                return tst.TimeStampInfo.MessageImprintAlgOid;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Tokenin imzasını, message imprint değerinin verilen veriyle eşleştiğini ve zaman damgası zamanında sertifikanın geçerliliğini kontrol eden metottur.
        /// </summary>
        /// <param name="tsTokenBytes">Byte array türünde gönderilen zaman damgası tokeni</param>
        /// <param name="tsInputBytes">Byte diziside gönderilen input.</param>
        /// <returns>İşlem başarılı olduğunda ZAMAN_DAMGASI_DOGRULAMA_GECERLI değeri döner. Geçersiz ise ilgili hata kodunu döner.</returns>
        protected internal int zamanDamgasiTokenDogrula(byte[] tsTokenBytes, byte[] tsInputBytes)
        {
            try
            {
                CmsSignedData cms = new CmsSignedData(tsTokenBytes);
                TimeStampToken tst = new TimeStampToken(cms);

                SignerInformationStore signers = cms.GetSignerInfos();
                ArrayList signersList = (ArrayList)signers.GetSigners();
                if (signersList.Count == 0)
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                }
                SignerInformation signer = (SignerInformation)signersList[0];

                //zaman damgasindan sertifikayi alalim
                X509Certificate tsCert = zamanDamgasindanSertifikaOku(tsTokenBytes);
                if (tsCert == null)
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_BULUNAMADI;

                //once token kriptografik olarak dogru mu diye bakalim
                Org.BouncyCastle.Crypto.IDigest hashAlg1 = DogrulamaNesnesi.getDigestObjectForObjectId(signer.DigestAlgOid);

                byte[] encSignedAttrs = signer.GetEncodedSignedAttributes();
                encSignedAttrs[0] = (byte)'1';

                byte[] sig = signer.GetSignature();

                RsaDigestSigner rsaDigest = new RsaDigestSigner(hashAlg1);
                rsaDigest.Init(false, tsCert.GetPublicKey());

                rsaDigest.BlockUpdate(encSignedAttrs, 0, encSignedAttrs.Length);


                if (!rsaDigest.VerifySignature(sig))
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ;
                }

                //imzali ozelliklerdeki message digest tokenin icerigiyle eslesiyor mu diye bakalim
                if (!messageDigestIcerikleEslesiyor(cms, signer))
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ;
                }

                byte[] tsSigValueDigestTokenFromTSACert = tst.TimeStampInfo.GetMessageImprintDigest();

                //hash1 = sunulan ve hash2 = bizim hesapladigimiz
                string hashOID1 = tst.TimeStampInfo.MessageImprintAlgOid;
                Org.BouncyCastle.Crypto.IDigest hashAlg2 = DogrulamaNesnesi.getDigestObjectForObjectId(hashOID1);

                hashAlg2.BlockUpdate(tsInputBytes, 0, tsInputBytes.Length);
                byte[] ourSigValueDigest = new byte[hashAlg2.GetDigestSize()];
                hashAlg2.DoFinal(ourSigValueDigest, 0);

                if (!DogrulamaNesnesi.areByteArraysEqual(tsSigValueDigestTokenFromTSACert, ourSigValueDigest))
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ;
                }

                //zaman damgasi zamanina bakalim
                try
                {
                    tsCert.CheckValidity(tst.TimeStampInfo.GenTime);
                }
                catch (CertificateNotYetValidException)
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                }
                catch (CertificateExpiredException)
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                }

                return ZAMAN_DAMGASI_DOGRULAMA_GECERLI;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
            }
        }

        /// <summary>
        /// zamanDamgasiTokenDogrula(tsTokenBytes, tsInputBytes) metodunun hazır özet değeriyle çalışan halidir.
        /// Hazırdan özet girildiği için özet algoritma OID belirtilmeye gerek duyulmamıştır.
        /// </summary>
        /// <param name="tsTokenBytes">Byte array türünde gönderilen zaman damgası tokeni</param>
        /// <param name="tsInputHashBytes">Byte array türünde verinin özeti</param>
        /// <returns>İşlem başarılı olduğunda ZAMAN_DAMGASI_DOGRULAMA_GECERLI değeri döner. Geçersiz ise ilgili hata kodunu döner.</returns>
        protected internal int zamanDamgasiTokenDogrulaHazirOzetKullan(byte[] tsTokenBytes, byte[] tsInputHashBytes)
        {
            try
            {
                CmsSignedData cms = new CmsSignedData(tsTokenBytes);
                TimeStampToken tst = new TimeStampToken(cms);

                SignerInformationStore signers = cms.GetSignerInfos();
                ArrayList signersList = (ArrayList)signers.GetSigners();
                if (signersList.Count == 0)
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
                }
                SignerInformation signer = (SignerInformation)signersList[0];

                //zaman damgasindan sertifikayi alalim
                X509Certificate tsCert = zamanDamgasindanSertifikaOku(tsTokenBytes);
                if (tsCert == null)
                    return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_SERTIFIKA_BULUNAMADI;

                //once token kriptografik olarak dogru mu diye bakalim
                Org.BouncyCastle.Crypto.IDigest hashAlg1 = DogrulamaNesnesi.getDigestObjectForObjectId(signer.DigestAlgOid);

                byte[] encSignedAttrs = signer.GetEncodedSignedAttributes();
                encSignedAttrs[0] = (byte)'1';

                byte[] sig = signer.GetSignature();

                RsaDigestSigner rsaDigest = new RsaDigestSigner(hashAlg1);
                rsaDigest.Init(false, tsCert.GetPublicKey());

                rsaDigest.BlockUpdate(encSignedAttrs, 0, encSignedAttrs.Length);


                if (!rsaDigest.VerifySignature(sig))
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ;
                }

                //imzali ozelliklerdeki message digest tokenin icerigiyle eslesiyor mu diye bakalim
                if (!messageDigestIcerikleEslesiyor(cms, signer))
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ;
                }

                //zaman damgasi zamanina bakalim
                try
                {
                    tsCert.CheckValidity(tst.TimeStampInfo.GenTime);
                }
                catch (CertificateNotYetValidException)
                {
                    zincirDogrulamaHataKodu = ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                    zincirDogrulamaInfo = getCommonName(tsCert.SubjectDN) + " isimli sertifika zaman damgası süresinin dışında!";
                    return ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                }
                catch (CertificateExpiredException)
                {
                    zincirDogrulamaHataKodu = ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                    zincirDogrulamaInfo = getCommonName(tsCert.SubjectDN) + " isimli sertifika zaman damgası süresinin dışında!";
                    return ZAMAN_DAMGASI_DOGRULAMA_ZAMAN_SERTIFIKA_GECERLILIGI_DISINDA;
                }

                //sunulan ozet ile tokendeki ozeti karsilastiralim
                byte[] tsSigValueDigestTokenFromTSACert = tst.TimeStampInfo.GetMessageImprintDigest();

                if (!DogrulamaNesnesi.areByteArraysEqual(tsSigValueDigestTokenFromTSACert, tsInputHashBytes))
                {
                    return ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ;
                }

                return ZAMAN_DAMGASI_DOGRULAMA_GECERLI;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_HATA_OLUSTU;
            }
        }
        /// <summary>
        /// İmzanın signer info objesinin imza değeri için zaman damgası alıp bunu imzalanmamış öznitelik olarak ekleyen metottur.
        /// </summary>
        /// <param name="signerInfo">Zaman damgasının ekleneceği signer info</param>
        /// <param name="zdSunucuAdresi">Zaman damgasınının alınacağı sunucu</param>
        /// <param name="zdKullanici">Sunucuya erişmek için kullanılan kullanıcı adı</param>
        /// <param name="zdParola">Sunucuya erişmek için kullanılan kullanıcının parolası</param>
        /// <returns>İşlem başarılı olduğunda SignerInfo türünde imza bilgisi döner, başarısız olması halinde null.</returns>
        private SignerInfo updateSignerInformationWithTimestamp(SignerInfo signerInfo, String zdSunucuAdresi, String zdKullanici, String zdParola)
        {
            try
            {
                byte[] sigValue = signerInfo.EncryptedDigest.GetOctets();

                Console.WriteLine("Hash alg = " + this.tsReqHashAlgorithm);

                Org.BouncyCastle.Crypto.IDigest sigValueHashAlg = DogrulamaNesnesi.getDigestObjectForObjectId(this.tsReqHashAlgorithm);

                sigValueHashAlg.BlockUpdate(sigValue, 0, sigValue.Length);
                byte[] hashedSigVal = new byte[sigValueHashAlg.GetDigestSize()];
                sigValueHashAlg.DoFinal(hashedSigVal, 0);

                Console.WriteLine("SigValHash len = " + hashedSigVal.Length);

                SecureRandom rnd = new SecureRandom();
                byte[] nonceBytes = new byte[256 / 8];
                rnd.NextBytes(nonceBytes);
                Org.BouncyCastle.Math.BigInteger nonce = new Org.BouncyCastle.Math.BigInteger(nonceBytes);
                if (nonce.CompareTo(Org.BouncyCastle.Math.BigInteger.Zero) < 0)
                {
                    nonce = nonce.Negate();
                }

                TimeStampRequestGenerator tspRequestGenerator = new TimeStampRequestGenerator();
                byte[] TspResponseByte = null;

                if (zdSunucuAdresi.ToLower().Contains("kamusm"))
                {
                    tspRequestGenerator.SetCertReq(true);
                    tspRequestGenerator.SetReqPolicy(KAMUSM_TSREQ_POLICY);
                    TimeStampRequest TspRequest = tspRequestGenerator.Generate(this.tsReqHashAlgorithm, hashedSigVal, nonce);
                    //byte derleri yapip http uzerinden istek gonderelim
                    byte[] tsrReqByte = TspRequest.GetEncoded();
                    TspResponseByte = getTSARespViaHTTPFromKamuSM(zdSunucuAdresi, zdKullanici, zdParola, tsrReqByte, hashedSigVal, this.expect100Continue, this.keepAlive);
                }
                else
                {
                    TimeStampRequest TspRequest = tspRequestGenerator.Generate(this.tsReqHashAlgorithm, hashedSigVal, nonce);
                    //byte derleri yapip http uzerinden istek gonderelim
                    byte[] tsrReqByte = TspRequest.GetEncoded();
                    TspResponseByte = getTSARespViaHTTP(zdSunucuAdresi, zdKullanici, zdParola, tsrReqByte, this.expect100Continue, this.keepAlive);
                }

                if (TspResponseByte == null)
                {
                    zdHataKodu = ZAMAN_DAMGASI_HATA_BAGLANTI;
                    return null;
                }

                //Tsp cevabini isle
                TimeStampResponse tsrResponse = new TimeStampResponse(TspResponseByte);
                if (tsrResponse.Status == STATUS_GRANTED || tsrResponse.Status == STATUS_GRANTED_WITH_MODS)
                {
                    Console.WriteLine("Timestamp received OK");
                    zdHataKodu = ZAMAN_DAMGASI_EKLENDI;
                }
                else if (tsrResponse.Status == STATUS_REJECTION || tsrResponse.Status == STATUS_WAITING || tsrResponse.Status == STATUS_REVOCATION_WARNING || tsrResponse.Status == STATUS_REVOCATION_NOTIFICATION)
                {
                    Console.WriteLine("TSResp status = " + tsrResponse.Status);
                    zdHataKodu = ZAMAN_DAMGASI_HATA_REDDEDILDI;
                    return null;
                }

                DerObjectIdentifier timestampAttrOid = new DerObjectIdentifier(ZamanDamgasiNesnesi.TIMESTAMP_ATTRIBUTE_ID);

                //encode the tsrresponse
                Asn1Encodable[] tsEncodable = new Asn1Encodable[1];
                tsEncodable[0] = tsrResponse.TimeStampToken.ToCmsSignedData().ContentInfo;
                Asn1EncodableVector vecRev = new Asn1EncodableVector(tsEncodable);
                DerSet attrValue = new DerSet(vecRev);
                Org.BouncyCastle.Asn1.Cms.Attribute attr = new Org.BouncyCastle.Asn1.Cms.Attribute(timestampAttrOid, attrValue);

                ArrayList existingValues = new ArrayList();

                DerSet signerInfoUnauthenticatedAttr = (DerSet)signerInfo.UnauthenticatedAttributes;
                if (signerInfoUnauthenticatedAttr != null)
                {
                    foreach (object o in signerInfoUnauthenticatedAttr)
                    {
                        Org.BouncyCastle.Asn1.Cms.Attribute x509Attr = null;
                        if (o is DerSequence)
                        {
                            x509Attr = new Org.BouncyCastle.Asn1.Cms.Attribute((DerSequence)o);
                        }
                        else
                        {
                            x509Attr = (Org.BouncyCastle.Asn1.Cms.Attribute)o;
                        }
                        existingValues.Add(x509Attr);
                    }
                }
                existingValues.Add(attr);

                Asn1Encodable[] vec = new Asn1Encodable[existingValues.Count];
                for (int i = 0; i < existingValues.Count; i++)
                {
                    vec[i] = (Org.BouncyCastle.Asn1.Cms.Attribute)existingValues[i];
                }

                DerSet unsignedAttrValueSet = new DerSet(vec);


                SignerInfo signerInfoObj = new SignerInfo(
                            signerInfo.SignerID,
                            signerInfo.DigestAlgorithm,
                            signerInfo.AuthenticatedAttributes,
                            signerInfo.DigestEncryptionAlgorithm,
                            signerInfo.EncryptedDigest,
                            unsignedAttrValueSet);

                return signerInfoObj;
            }
            catch (Exception e)
            {
                zdHataKodu = ZAMAN_DAMGASI_HATA_ISTEMCI_GENEL;
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Zaman damgası isteğini HTTP üzerinden sunucuya gönderip sunucunun cevabını dönen metottur.
        /// </summary>
        /// <param name="zdSunucuAdresi">Zaman damgasının alınacağı sunucu</param>
        /// <param name="zdKullanici">Sunucuya erişmek için kullanılan kullanıcı adı</param>
        /// <param name="zdParola">Sunucuya erişmek için kullanılan kullanıcının parolası</param>
        /// <param name="tsReqBytes">DER kodlanmış zaman damgası isteği.</param>
        /// <param name="e100c">ServicePoint.Expect100Continue değeri.</param>
        /// <param name="keepAlive">HttpWebRequest KeepAlive değeri.</param>
        /// <returns>Sunucudan gelen zaman damgası cevabının byte dizisi, hata halinde null.</returns>
        /// <summary>
        /// Tokenin imzali ozelliklerindeki message digest, tokenin icerigi (TSTInfo) ile eslesiyor mu?
        /// </summary>
        private static bool messageDigestIcerikleEslesiyor(CmsSignedData cms, SignerInformation signer)
        {
            byte[] signedMessageDigest = ((DerOctetString)signer.SignedAttributes[CmsAttributes.MessageDigest].AttrValues[0]).GetOctets();
            Org.BouncyCastle.Crypto.IDigest contentDigest = DogrulamaNesnesi.getDigestObjectForObjectId(signer.DigestAlgOid);
            byte[] tstInfoBytes = (byte[])cms.SignedContent.GetContent();
            contentDigest.BlockUpdate(tstInfoBytes, 0, tstInfoBytes.Length);
            byte[] tstInfoDigest = new byte[contentDigest.GetDigestSize()];
            contentDigest.DoFinal(tstInfoDigest, 0);
            return DogrulamaNesnesi.areByteArraysEqual(signedMessageDigest, tstInfoDigest);
        }

        private static byte[] getTSARespViaHTTP(string zdSunucuAdresi, string zdKullanici, string zdParola, byte[] tsReqBytes, bool e100c, bool keepAlive)
        {
            try
            {
                HttpWebRequest hwReq = (HttpWebRequest)HttpWebRequest.Create(zdSunucuAdresi);
                hwReq.Method = "POST";
                hwReq.ContentType = "application/timestamp-query";
                hwReq.ContentLength = tsReqBytes.Length;
                hwReq.Credentials = new NetworkCredential(zdKullanici, zdParola);

                hwReq.ServicePoint.Expect100Continue = e100c;
                hwReq.KeepAlive = keepAlive;

                Stream dataStream = hwReq.GetRequestStream();
                dataStream.Write(tsReqBytes, 0, tsReqBytes.Length);
                dataStream.Flush();

                Stream dataStreamRes = hwReq.GetResponse().GetResponseStream();
                MemoryStream respStream = new MemoryStream();
                byte[] bytesResp = new byte[20000];
                int readBytes;
                while ((readBytes = dataStreamRes.Read(bytesResp, 0, bytesResp.Length)) > 0)
                {
                    respStream.Write(bytesResp, 0, readBytes);
                }

                byte[] TspResponseByte = respStream.ToArray();
                dataStream.Close();
                dataStreamRes.Close();

                return TspResponseByte;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Kamu SM zaman damgası sunucusuna kimlik bilgisi başlığıyla zaman damgası isteği gönderen metottur.
        /// </summary>
        /// <param name="zdSunucuAdresi">Zaman damgasının alınacağı sunucu</param>
        /// <param name="zdKullanici">Sunucuya erişmek için kullanılan sayısal kullanıcı numarası</param>
        /// <param name="zdParola">Sunucuya erişmek için kullanılan kullanıcının parolası</param>
        /// <param name="tsReqBytes">DER kodlanmış zaman damgası isteği.</param>
        /// <param name="tsCoreInputHash">Zaman damgası istenen verinin özeti</param>
        /// <param name="e100c">ServicePoint.Expect100Continue değeri.</param>
        /// <param name="keepAlive">HttpWebRequest KeepAlive değeri.</param>
        /// <returns>Sunucudan gelen zaman damgası cevabının byte dizisi, hata halinde null.</returns>
        private static byte[] getTSARespViaHTTPFromKamuSM(string zdSunucuAdresi, string zdKullanici, string zdParola, byte[] tsReqBytes, byte[] tsCoreInputHash, bool e100c, bool keepAlive)
        {
            try
            {
                //ilk once parametreleri ayarlayalim
                ASCIIEncoding ae = new System.Text.ASCIIEncoding();
                byte[] passwBytes = ae.GetBytes(zdParola);
                byte[] salt = new byte[8];
                byte[] iv = new byte[128 / 8];
                byte[] encKey = new byte[256 / 8];
                SecureRandom sr = new SecureRandom();
                sr.NextBytes(salt);
                sr.NextBytes(iv);

                PbeParametersGenerator pbkdf = new Pkcs5S2ParametersGenerator();
                pbkdf.Init(passwBytes, salt, ZamanDamgasiNesnesi.KAMUSM_KEYGEN_ITERCOUNT);
                ICipherParameters cpkey = pbkdf.GenerateDerivedParameters(ZamanDamgasiNesnesi.KAMUSM_AES_KEY_SIZE_BITS);
                KeyParameter kp = cpkey as KeyParameter;
                encKey = kp.GetKey();

                //Java'daki 'AES/CBC/PKCS5PADDING' modu olan CBCBlockCipher + PaddedBufferedBlockCipher(pkcs7padding) ile ayni sifrelemenin C# karşılığını oluşturalım.

                MemoryStream memIn = new MemoryStream(tsCoreInputHash);
                MemoryStream memOutput = new MemoryStream();

                IBlockCipher _blockCipher = new CbcBlockCipher(new AesEngine());

                IBufferedCipher cipher = new PaddedBufferedBlockCipher(_blockCipher, new Pkcs7Padding());
                KeyParameter _keyParam = ParameterUtilities.CreateKeyParameter("AES", encKey, 0, (256 / 8));
                cipher.Init(true, new ParametersWithIV(_keyParam, iv, 0, 128 / 8));
                CipherStream cs = new CipherStream(memIn, cipher, null);

                int str = -1;
                while ((str = cs.ReadByte()) >= 0)
                {
                    memOutput.WriteByte((byte)str);
                }
                memOutput.Close();
                cs.Close();
                byte[] encBytes = memOutput.ToArray();

                //enc code ve info verileri icin vektor olusturalim

                Asn1Encodable[] asn1Vect = new Asn1Encodable[5];

                DerInteger userIdForSTHSInt = new DerInteger(Convert.ToInt32(zdKullanici));
                asn1Vect[0] = userIdForSTHSInt;

                DerOctetString saltDOS = new DerOctetString(salt);
                asn1Vect[1] = saltDOS;

                DerInteger pbkdfRepNumber = new DerInteger(ZamanDamgasiNesnesi.KAMUSM_KEYGEN_ITERCOUNT);
                asn1Vect[2] = pbkdfRepNumber;

                DerOctetString ivDOS = new DerOctetString(iv);
                asn1Vect[3] = ivDOS;

                DerOctetString encBytesDOS = new DerOctetString(encBytes);
                asn1Vect[4] = encBytesDOS;

                Asn1EncodableVector asn1EnVect = new Asn1EncodableVector(asn1Vect);
                DerSequence identitySeq = new DerSequence(asn1EnVect);
                byte[] derEncBaytes = identitySeq.GetDerEncoded();

                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < derEncBaytes.Length; i++)
                {
                    sb.Append(derEncBaytes[i].ToString("x2"));
                }
                string identityHex = sb.ToString();

                //istegi gonderelim

                HttpWebRequest hwReq = (HttpWebRequest)HttpWebRequest.Create(zdSunucuAdresi);
                hwReq.Method = "POST";
                hwReq.ContentType = "application/timestamp-query";
                hwReq.ContentLength = tsReqBytes.Length;
                hwReq.UserAgent = "UEKAE TSS Client";
                hwReq.Headers["Identity"] = identityHex + identityHex;

                hwReq.ServicePoint.Expect100Continue = e100c;
                hwReq.KeepAlive = keepAlive;

                Stream dataStream = hwReq.GetRequestStream();
                dataStream.Write(tsReqBytes, 0, tsReqBytes.Length);
                dataStream.Flush();

                Stream dataStreamRes = hwReq.GetResponse().GetResponseStream();
                MemoryStream respStream = new MemoryStream();
                byte[] bytesResp = new byte[20000];
                int readBytes;
                while ((readBytes = dataStreamRes.Read(bytesResp, 0, bytesResp.Length)) > 0)
                {
                    respStream.Write(bytesResp, 0, readBytes);
                }

                byte[] TspResponseByte = respStream.ToArray();
                dataStream.Close();
                dataStreamRes.Close();

                return TspResponseByte;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.WriteLine(e.StackTrace);
                return null;
            }
        }

        /// <summary>
        /// Üstteki imzanın karşıt imza özniteliğini verilen signer info ile güncelleyen metottur.
        /// </summary>
        /// <param name="parentSignerInfo">Üstteki/ilgili olan imzaya ait signer info</param>
        /// <param name="counterSignerInfo">Karşıt imza olarak yerleştirilecek imzanın signer info'su</param>
        /// <returns>Güncellenmiş SignerInfo türünde imza bilgisi.</returns>
        private SignerInfo updateCounterSignatureOnSignerInfo(SignerInfo parentSignerInfo, SignerInfo counterSignerInfo)
        {
            DerSet parentSigUnauthenticatedAttr = (DerSet)parentSignerInfo.UnauthenticatedAttributes;

            ArrayList existingValues = new ArrayList();

            foreach (DerSequence o in parentSigUnauthenticatedAttr)
            {
                Org.BouncyCastle.Asn1.Cms.Attribute parSignerAttribs = new Org.BouncyCastle.Asn1.Cms.Attribute(o);

                if (parSignerAttribs.AttrType.Id.Equals("1.2.840.113549.1.9.6"))
                {
                    Asn1Encodable[] csarrayValues = new Asn1Encodable[parSignerAttribs.AttrValues.Count];
                    for (int j = 0; j < csarrayValues.Length; j++)
                    {
                        SignerInfo csInfo = SignerInfo.GetInstance(parSignerAttribs.AttrValues[j]);
                        csarrayValues[j] = csInfo.EncryptedDigest.Equals(counterSignerInfo.EncryptedDigest) ? counterSignerInfo : csInfo;
                    }
                    DerSet counterSigSetVal = new DerSet(csarrayValues);
                    Org.BouncyCastle.Asn1.Cms.Attribute newParSignerAttribs = new Org.BouncyCastle.Asn1.Cms.Attribute(parSignerAttribs.AttrType, counterSigSetVal);
                    existingValues.Add(newParSignerAttribs);
                }
                else
                {
                    existingValues.Add(parSignerAttribs);
                }
            }

            Asn1Encodable[] vec = new Asn1Encodable[existingValues.Count];
            for (int i = 0; i < existingValues.Count; i++)
            {
                vec[i] = (Org.BouncyCastle.Asn1.Cms.Attribute)existingValues[i];
            }

            DerSet unsignedAttrValueSet = new DerSet(vec);


            SignerInfo signerInfoObj = new SignerInfo(
                        parentSignerInfo.SignerID,
                        parentSignerInfo.DigestAlgorithm,
                        parentSignerInfo.AuthenticatedAttributes,
                        parentSignerInfo.DigestEncryptionAlgorithm,
                        parentSignerInfo.EncryptedDigest,
                        unsignedAttrValueSet);

            return signerInfoObj;
        }

        /// <summary>
        /// Verilen X509 isminden common name (CN) değerini döndüren metottur.
        /// </summary>
        /// <param name="givenName">X509Name objesi olarak verilen isim.</param>
        /// <returns>Common name değeri, bulunamazsa null.</returns>
        private string getCommonName(X509Name givenName)
        {
            try
            {
                string commonName = (string)givenName.GetValues(new DerObjectIdentifier("2.5.4.3"))[0];
                return commonName;
            }
            catch (Exception e)
            {
                return null;
            }
        }
        /// <summary>
        /// Sertifika iptal kontrolü sonucunu açıklayan mesaja döndürür
        /// </summary>
        /// <returns>Sonuca karşılık gelen mesaj.</returns>
        private string getMessageForRevocationCheckResult(int revCheckRes, X509Certificate checkedCert)
        {
            string commonName = getCommonName(checkedCert.SubjectDN);
            switch (revCheckRes)
            {
                case DogrulamaNesnesi.OCSP_SERTIFIKA_GECERLI: 
                    return commonName + " isimli sertifika OCSP kontrolüne göre geçerli";
                case DogrulamaNesnesi.OCSP_SERTIFIKA_IPTAL_EDILMIS: 
                    return commonName + " isimli sertifika OCSP kontrolüne göre iptal edilmiş";
                case DogrulamaNesnesi.OCSP_SERTIFIKA_BILINMIYOR: 
                    return commonName + " isimli sertifika OCSP kontrolüne göre ESHS tarafından bilinmiyor";
                case DogrulamaNesnesi.OCSP_CEVABI_VERILEN_SERTIFIKA_ICIN_DEGIL: 
                    return "OCSP cevabı " + commonName + " isimli sertifika için oluşturulmamış";
                case DogrulamaNesnesi.OCSP_YANIT_BILINMEYEN_IMZA_ALGORITMASI: 
                    return commonName + " isimli sertifika için verilen OCSP cevabı üzerindeki imza algoritması desteklenmiyor";
                case DogrulamaNesnesi.OCSP_YANIT_DOGRULAMA_ISLEMINDE_HATA: 
                    return commonName + " isimli sertifika için verilen OCSP cevabı doğrulama işleminde hata";
                case DogrulamaNesnesi.OCSP_YANIT_DOGRULAMA_SERTIFIKASI_BULUNAMADI: 
                    return commonName + " isimli sertifika için verilen OCSP cevabında yanıt doğrulama sertifikası bulunamadı";
                case DogrulamaNesnesi.OCSP_YANIT_DOGRULAMA_SERTIFIKASI_CRL_HATASI: 
                    return commonName + " isimli sertifika için verilen OCSP cevabı doğrulama sertifikası SİL kontrolüyle doğrulanamadı";
                case DogrulamaNesnesi.OCSP_YANIT_DOGRULAMA_SERTIFIKASI_DOGRULANAMADI: 
                    return commonName + " isimli sertifika için verilen OCSP cevabı doğrulama sertifikası güvenilir sertifikalarla doğrulanamadı: " + this.sonOcspZincirKontrolSonucu.dogrulamaSonucMesajiAl();
                case DogrulamaNesnesi.OCSP_YANIT_DOGRULAMA_SERTIFIKASI_SURE_HATASI: 
                    return commonName + " isimli sertifika için verilen OCSP cevabı doğrulama sertifikası geçerlilik süresi sona ermiş";
                case DogrulamaNesnesi.OCSP_YANIT_GECERSIZ: 
                    return commonName + " isimli sertifika için verilen OCSP cevabı geçersiz";
                case DogrulamaNesnesi.OCSP_YANIT_ZAMANI_YANIT_SERTIFIKASI_GECERLILIK_SURESI_ILE_UYUMSUZ: 
                    return commonName + " isimli sertifika için verilen OCSP cevabının zamanı yanıt doğrulama sertifikasının süresi dışında";
                case DogrulamaNesnesi.OCSP_YANIT_ZAMANI_REFERANS_ZAMAN_ILE_UYUMSUZ: 
                    return commonName + " isimli sertifika için verilen OCSP cevabı referans zamandan eski";

                case DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI: 
                    return commonName + " isimli sertifika SİL kontrolüne göre geçerli";
                case DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_IPTAL_EDILMIS: 
                    return commonName + " isimli sertifika SİL kontrolüne göre iptal edilmiş";
                case DogrulamaNesnesi.CRL_DOSYA_YAPISI_BOZUK: 
                    return commonName + " isimli sertifika için verilen SİL dosya yapısı bozuk";
                case DogrulamaNesnesi.CRL_DOSYASI_ESKI: 
                    return commonName + " isimli sertifika için verilen SİL dosyası geçerlilik süresi uygun değil";
                case DogrulamaNesnesi.CRL_DOSYASI_UZERINDEKI_IMZA_GECERSIZ: 
                    return commonName + " isimli sertifika için verilen SİL dosyası üzerindeki imza geçerli değil";
                case DogrulamaNesnesi.CRL_DOSYASINI_IMZALAYAN_ESHS_SERTIFIKASI_BILINMIYOR: 
                    return commonName + " isimli sertifika için verilen SİL dosyası güvenilir sertifikalarla doğrulanamadı";
                case DogrulamaNesnesi.CRL_KONTROLUNDE_ISTEMCI_HATASI: 
                    return commonName + " isimli sertifika için verilen SİL dosyası kontrol edilirken hata oluştu";
                default: 
                    return "";
            }
        }

        /// <summary>
        /// Zincirdeki son sertifikanın verenini kökler listesinde bulup zincire ekler ve recursive olarak kendisini çağırır.
        /// Bu işlemi kökler listesinde yer alan kendi kendini imzalayan kök bulunana kadar devam ettirir.
        /// </summary>
        /// <param name="chainUntilNow">O ana kadar oluşturulmuş sertifika zinciri.</param>
        /// <returns>Oluşturulmuş X509 sertifika zinciri, zincir tamamlanamazsa null.</returns>
        private ArrayList addIssuersInStoreToX509CertChain(ArrayList chainUntilNow)
        {
            if (chainUntilNow == null || chainUntilNow.Count == 0)
                return null;

            X509Certificate x509Cert = (X509Certificate)chainUntilNow[chainUntilNow.Count - 1];
            if (this.isDirectIssuer(x509Cert, x509Cert))
                return (kokler != null && kokler.Contains(x509Cert)) ? chainUntilNow : null;

            for (int i = 0; i < kokler.Count; i++)
            {
                if (this.isDirectIssuer(x509Cert, (X509Certificate)kokler[i]))
                {
                    chainUntilNow.Add((X509Certificate)kokler[i]);
                    return this.addIssuersInStoreToX509CertChain(chainUntilNow);
                }
            }
            return null;
        }


        /// <summary>
        /// Sertifikanın veren adının ve imzasının verilen sertifikayla eşleşip eşleşmediğini kontrol eden metottur. 
        /// </summary>
        /// <param name="verifiedCert">Doğrulanacak sertifika.</param>
        /// <param name="issuerCert">Veren olduğu kontrol edilecek sertifika.</param>
        /// <returns>Veren adı eşleşiyor ve imza doğrulanıyorsa true, aksi halde false.</returns>
        protected internal bool isDirectIssuer(X509Certificate verifiedCert, X509Certificate issuerCert)
        {
            if (!verifiedCert.IssuerDN.Equivalent(issuerCert.SubjectDN))
            {
                return false;
            }
            bool isIssuer = false;
            try
            {
                verifiedCert.Verify(issuerCert.GetPublicKey());
                isIssuer = true;
            }
            catch (Exception e)
            {
                isIssuer = false;
            }
            return isIssuer;
        }
        #endregion
    }

}
