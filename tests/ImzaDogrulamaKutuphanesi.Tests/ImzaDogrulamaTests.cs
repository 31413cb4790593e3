/*
 * Checks the library's verification and certificate inspection on signatures built in memory with
 * TestPki: attached and detached verification, matching against loaded roots, reading subject
 * fields, splitting out serial (counter) and parallel signatures, and the qualified-certificate
 * content checks of ArsivlemeNesnesi. Before verifying, each test loads its own roots through
 * KokleriYukle, because DogrulamaNesnesi holds them statically. Tampering works by flipping one
 * bit of the signed content inside the encoded signature. Any certificate reached through
 * TestPki.CA starts the shared server.
 */
using System;
using System.Text;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.X509.Qualified;
using Org.BouncyCastle.X509;
using TrustServices;
using Xunit;

namespace ImzaDogrulamaKutuphanesi.Tests
{
    /// <summary>Jobs of the library that need no server: CMS verification, signer details,
    /// serial and parallel signatures, certificate content checks.</summary>
    public class ImzaDogrulamaTests
    {
        /// <summary>
        /// Content placed verbatim inside attached signatures, which is where IcerikDegistir finds
        /// it.
        /// </summary>
        private static readonly byte[] veri = Encoding.UTF8.GetBytes("imzalanacak belge icerigi");
        /// <summary>
        /// Issued once on first use of Imzaci and then reused by every test in the class.
        /// </summary>
        private static IssuedCertificate imzaci;

        private static IssuedCertificate Imzaci
        {
            get
            {
                if (imzaci == null)
                    imzaci = TestPki.CA.IssueCertificate("CN=Ayse Yilmaz, SERIALNUMBER=12345678901, C=TR, L=Ankara, O=Test Kurum, OU=Test Birim");
                return imzaci;
            }
        }

        /// <summary>
        /// Resets the static roots first. With no arguments it trusts the root and sub-root,
        /// otherwise exactly the given certificates.
        /// </summary>
        private static void KokleriYukle(params X509Certificate[] kokler)
        {
            DogrulamaNesnesi.yuklenmisKokleriTemizle();
            if (kokler.Length == 0) kokler = new[] { TestPki.CA.Root.Certificate, TestPki.CA.SubRoot.Certificate };
            foreach (X509Certificate k in kokler)
                DogrulamaNesnesi.kokAltKokSertifikaYukle(k);
        }

        /// <summary>
        /// Copies the signature and flips the lowest bit of the first byte of the embedded content.
        /// The signer's digest then no longer matches. For a detached signature the content is
        /// absent, IndexOf returns -1 and indexing throws.
        /// </summary>
        private static byte[] IcerikDegistir(byte[] imza)
        {
            byte[] degisik = (byte[])imza.Clone();
            int i = IndexOf(degisik, veri);
            degisik[i] ^= 0x01;
            return degisik;
        }

        /// <summary>
        /// Plain forward search that returns the first start index or -1. The loop bound keeps i +
        /// j inside dizi. For example, searching {2,3} in {1,2,3,2,3} returns 1. An empty aranan
        /// returns 0.
        /// </summary>
        internal static int IndexOf(byte[] dizi, byte[] aranan)
        {
            for (int i = 0; i + aranan.Length <= dizi.Length; i++)
            {
                int j = 0;
                while (j < aranan.Length && dizi[i + j] == aranan[j]) j++;
                if (j == aranan.Length) return i;
            }
            return -1;
        }

        [Fact]
        public void EkliImzaDogrulanirVeDegisenIcerikGecersizOlur()
        {
            KokleriYukle();
            byte[] imza = TestPki.Sign(Imzaci, veri, true);
            SonucBilgileri sonuc = DogrulamaNesnesi.imzaDogrula(imza);
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, sonuc.getImzaDogrulamaSonucu());
            // The content returned from the verification result must equal the bytes that were
            // signed.
            Assert.Equal(veri, DogrulamaNesnesi.imzadanOrijinalVeriAl(sonuc));
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERSIZ, DogrulamaNesnesi.imzaDogrula(IcerikDegistir(imza)).getImzaDogrulamaSonucu());
        }

        [Fact]
        public void AyrikImzaDogrulanirVeDegisenVeriGecersizOlur()
        {
            KokleriYukle();
            byte[] imza = TestPki.Sign(Imzaci, veri, false);
            // true in Sign would embed the content; here false leaves it out, and the data is
            // passed separately to ayrikImzaDogrula.
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.ayrikImzaDogrula(imza, veri).getImzaDogrulamaSonucu());
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERSIZ, DogrulamaNesnesi.ayrikImzaDogrula(imza, Encoding.UTF8.GetBytes("baska icerik")).getImzaDogrulamaSonucu());
        }

        [Fact]
        public void YuklenmisKoklereZincirlenmeyenImzaciDogrulanamaz()
        {
            // The TSA certificate is not on the signer's chain, so trusting only it leaves the
            // signer unverifiable.
            KokleriYukle(TestPki.CA.Tsa.Certificate);
            byte[] imza = TestPki.Sign(Imzaci, veri, true);
            Assert.Equal(DogrulamaNesnesi.IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, DogrulamaNesnesi.imzaDogrula(imza).getImzaDogrulamaSonucu());

            // A self-signed signer is trusted only when it is among the loaded roots.
            IssuedCertificate kendinden = TestPki.Sertifika("CN=Kendinden Imzali, C=TR", "RSA", null, null);
            byte[] kendindenImza = TestPki.Sign(kendinden, veri, true);
            Assert.Equal(DogrulamaNesnesi.IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, DogrulamaNesnesi.imzaDogrula(kendindenImza).getImzaDogrulamaSonucu());
            KokleriYukle(kendinden.Certificate);
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.imzaDogrula(kendindenImza).getImzaDogrulamaSonucu());
        }

        [Fact]
        public void ImzaciBilgileriOkunur()
        {
            KokleriYukle();
            byte[] imza = TestPki.Sign(Imzaci, veri, true);
            SonucBilgileri sonuc = DogrulamaNesnesi.imzaDogrula(imza);
            Assert.Equal("12345678901", DogrulamaNesnesi.sertifikadanTCKNAl(sonuc));
            Assert.Equal("Ayse Yilmaz", DogrulamaNesnesi.sertifikadanIsimAl(sonuc));
            Assert.Equal("TR", DogrulamaNesnesi.sertifikadanUlkeKoduAl(sonuc));
            Assert.Equal("Ankara", DogrulamaNesnesi.sertifikadanSehirAl(sonuc));
            Assert.Equal("Test Kurum", DogrulamaNesnesi.sertifikadanKurumAl(sonuc));
            Assert.Equal("Test Birim", DogrulamaNesnesi.sertifikadanKurumsalBirimAl(sonuc));
            // The ESHS certificate in the result is the sub-root, the signer's direct issuer.
            Assert.Equal(TestPki.CA.SubRoot.Certificate, sonuc.getESHSSertifikasi());
            // A certificate issued with no extra extensions fails the qualified check, unlike the
            // one built in NitelikliSertifikaIcerikKontrollerindenGecer.
            Assert.False(DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(imza).sertifikaNitelikKontroluYap());
            IssuedCertificate ec = TestPki.Sertifika("CN=Ec Imzaci, C=TR", "EC", TestPki.CA.SubRoot, null);
            // Sertifika picks 256 as the key size for any algorithm other than RSA, so the EC key
            // reports 256 bits.
            Assert.Equal(256, new SertifikaBilgileri(ec.Certificate.GetEncoded()).sertifikaAnahtarUzunluguAl());
            // Bytes that are not a signature give null rather than an exception.
            Assert.Null(DogrulamaNesnesi.imzaSahibiSertifikaBilgileriniAl(Encoding.UTF8.GetBytes("imza degil")));
        }

        [Fact]
        public void SeriImzalarAyriImzalarOlarakAlinir()
        {
            KokleriYukle();
            IssuedCertificate ikinci = TestPki.CA.IssueCertificate("CN=Mehmet Demir, SERIALNUMBER=10987654321, C=TR");
            byte[] imza = TestPki.CounterSign(TestPki.Sign(Imzaci, veri, true), ikinci);
            // Only the counter-signature is returned; the main signature is not part of the array.
            byte[][] seri = DogrulamaNesnesi.imzadanSeriImzalariAl(imza);
            Assert.Single(seri);
            SonucBilgileri sonuc = DogrulamaNesnesi.imzaDogrula(seri[0]);
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, sonuc.getImzaDogrulamaSonucu());
            Assert.Equal("Mehmet Demir", DogrulamaNesnesi.sertifikadanIsimAl(sonuc));
            // A signature without counter-signatures gives an empty array, while non-CMS input
            // gives null.
            Assert.Empty(DogrulamaNesnesi.imzadanSeriImzalariAl(TestPki.Sign(Imzaci, veri, true)));
            Assert.Null(DogrulamaNesnesi.imzadanSeriImzalariAl(veri));
        }

        [Fact]
        public void ParalelImzalarAyriImzalarOlarakAlinir()
        {
            KokleriYukle();
            IssuedCertificate ikinci = TestPki.CA.IssueCertificate("CN=Mehmet Demir, SERIALNUMBER=10987654321, C=TR");
            // Generator already adds the first signer and embeds both certificates. The extra
            // AddSigner makes two SignerInfos over the same content.
            var g = TestPki.Generator(Imzaci, ikinci.Certificate);
            g.AddSigner(ikinci.PrivateKey, ikinci.Certificate, Org.BouncyCastle.Cms.CmsSignedGenerator.DigestSha256, TestPki.SignedAttributes(ikinci), null);
            byte[] imza = g.Generate(new Org.BouncyCastle.Cms.CmsProcessableByteArray(veri), true).GetEncoded();
            byte[][] paralel = DogrulamaNesnesi.imzadanParalelImzalariAl(imza);
            Assert.Equal(2, paralel.Length);
            // The order of the returned signatures is not assumed; each name just has to appear.
            Assert.Contains("Mehmet Demir", new[] { isim(paralel[0]), isim(paralel[1]) });
            Assert.Contains("Ayse Yilmaz", new[] { isim(paralel[0]), isim(paralel[1]) });
            Assert.Null(DogrulamaNesnesi.imzadanParalelImzalariAl(veri));
        }

        /// <summary>
        /// Verifies one split-out signature, requires it to be valid and returns the signer name
        /// read from it.
        /// </summary>
        private static string isim(byte[] imza)
        {
            SonucBilgileri sonuc = DogrulamaNesnesi.imzaDogrula(imza);
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, sonuc.getImzaDogrulamaSonucu());
            return DogrulamaNesnesi.sertifikadanIsimAl(sonuc);
        }

        [Fact]
        public void NitelikliSertifikaIcerikKontrollerindenGecer()
        {
            // The callback adds QC statements and a certificate-policies extension to the issued
            // certificate.
            IssuedCertificate nitelikli = TestPki.CA.IssueCertificate("CN=Nitelikli Imzaci, SERIALNUMBER=11111111110, C=TR", g =>
            {
                g.AddExtension(X509Extensions.QCStatements, false, new DerSequence(
                    new QCStatement(new DerObjectIdentifier("0.4.0.1862.1.1")),
                    new QCStatement(new DerObjectIdentifier("2.16.792.1.61.0.1.5070.1.1"))));
                g.AddExtension(X509Extensions.CertificatePolicies, false, new DerSequence(new PolicyInformation(
                    new DerObjectIdentifier("2.16.792.1.61.0.1.5070.1.1"),
                    new DerSequence(new PolicyQualifierInfo(PolicyQualifierID.IdQtUnotice,
                        new UserNotice(null, "Bu sertifika, 5070 sayili Elektronik Imza Kanununa gore nitelikli elektronik sertifikadir."))))));
            });
            byte[] imza = TestPki.Sign(nitelikli, veri, true);
            ArsivlemeNesnesi an = new ArsivlemeNesnesi();
            Assert.Equal(ArsivlemeNesnesi.NITELIKLI, an.imzaSahibiSertifikaNitelikKontroluYap(imza));
            Assert.Equal(ArsivlemeNesnesi.ILKELER_UYGUN, an.imzaSahibiSertifikaIlkeKontroluYap(imza));
            Assert.Equal(ArsivlemeNesnesi.ANAHTAR_KULLANIMI_INKAR_EDILEMEZLIK_TAMAM, an.imzaSahibiSertifikaAnahtarKullanimiKontroluYap(imza));
            Assert.True(DogrulamaNesnesi.imzadanSertifikaNitelikKontroluYap(imza));
        }

        [Fact]
        public void EksikUzantilarIcerikKontrollerindeBildirilir()
        {
            IssuedCertificate sade = TestPki.CA.IssueCertificate("CN=Sade Imzaci, C=TR", g =>
            {
                // The key usage has digitalSignature alone, so the non-repudiation check reports
                // it missing.
                g.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.DigitalSignature));
                // A single QC statement, which the nitelik check reports with its missing-OID
                // code.
                g.AddExtension(X509Extensions.QCStatements, false, new DerSequence(new QCStatement(new DerObjectIdentifier("0.4.0.1862.1.1"))));
            });
            byte[] imza = TestPki.Sign(sade, veri, true);
            ArsivlemeNesnesi an = new ArsivlemeNesnesi();
            Assert.Equal(ArsivlemeNesnesi.NITELIKLI_DEGIL_BTK_OID_EKSIK, an.imzaSahibiSertifikaNitelikKontroluYap(imza));
            Assert.Equal(ArsivlemeNesnesi.ILKELER_UZANTISI_EKSIK, an.imzaSahibiSertifikaIlkeKontroluYap(imza));
            Assert.Equal(ArsivlemeNesnesi.ANAHTAR_KULLANIMI_INKAR_EDILEMEZLIK_EKSIK, an.imzaSahibiSertifikaAnahtarKullanimiKontroluYap(imza));
            Assert.False(DogrulamaNesnesi.imzadanSertifikaNitelikKontroluYap(imza));
            // Input that is not a signature gives -1 instead of one of the named result codes.
            Assert.Equal(-1, an.imzaSahibiSertifikaNitelikKontroluYap(veri));
        }
    }
}
