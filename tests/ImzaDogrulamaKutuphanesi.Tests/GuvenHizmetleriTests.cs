/*
 * Exercises the library's network operations against the shared TrustServer that TestPki starts on
 * the loopback interface: creating and verifying time stamps, OCSP and CRL revocation checks,
 * building ES-X-Long structures, archive time stamps and downloading a missing sub-root. Before
 * verifying, each test sets up its own trust: KokleriYukle resets the roots held statically by
 * DogrulamaNesnesi, and ZamanDamgasi gives a ZamanDamgasiNesnesi roots from a new temporary
 * folder. Signatures are made per test with TestPki.Sign and freshly issued signer certificates,
 * so revoking one signer on the shared CA leaves the others valid.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Text;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using TrustServices;
using Xunit;

namespace ImzaDogrulamaKutuphanesi.Tests
{
    /// <summary>The library's network jobs (timestamps, OCSP, CRL, ES-X-Long, archive timestamps,
    /// sub-root download) through the trust-services stand-in on 127.0.0.1.</summary>
    public class GuvenHizmetleriTests
    {
        /// <summary>
        /// Fixed content that every test signs or time-stamps, and later passes again when
        /// verifying.
        /// </summary>
        private static readonly byte[] veri = Encoding.UTF8.GetBytes("zaman damgasi ve iptal kontrolu icin belge");

        /// <summary>
        /// Reading this goes through TestPki.Server, so the first use starts the shared server.
        /// </summary>
        private static string Tsa { get { return TestPki.Server.TsaUrl; } }

        /// <summary>
        /// Clears the roots loaded by an earlier test before loading, so only the given
        /// certificates are trusted. With no arguments it loads the root and sub-root. With
        /// arguments it loads exactly those, for example only the root in
        /// EksikAltKokCaIssuerAdresindenIndirilir.
        /// </summary>
        private static void KokleriYukle(params X509Certificate[] kokler)
        {
            DogrulamaNesnesi.yuklenmisKokleriTemizle();
            if (kokler.Length == 0) kokler = new[] { TestPki.CA.Root.Certificate, TestPki.CA.SubRoot.Certificate };
            foreach (X509Certificate k in kokler)
                DogrulamaNesnesi.kokAltKokSertifikaYukle(k);
        }

        /// <summary>
        /// Each call returns a new object with its own roots from a fresh folder. Asserting that
        /// loading succeeded makes a setup failure show here, not as a later verification code.
        /// </summary>
        private static ZamanDamgasiNesnesi ZamanDamgasi()
        {
            ZamanDamgasiNesnesi zd = new ZamanDamgasiNesnesi();
            Assert.True(zd.dizindenKokleriYukle(TestPki.RootsFolder()));
            return zd;
        }

        /// <summary>
        /// Each call issues a new certificate from the shared CA, so a test can revoke its signer
        /// without affecting other tests. Only the CN differs between calls.
        /// </summary>
        private static IssuedCertificate YeniImzaci(string isim)
        {
            return TestPki.CA.IssueCertificate("CN=" + isim + ", SERIALNUMBER=12345678901, C=TR");
        }

        [Fact]
        public void ZamanDamgasiOlusturulurVeDogrulanir()
        {
            ZamanDamgasiNesnesi zd = ZamanDamgasi();
            byte[] token = zd.zamanDamgasiOlustur(veri, Tsa, "", "");
            Assert.NotNull(token);
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_GECERLI, zd.zamanDamgasiDogrula(veri, token));
            // The same token checked against other data gives the cryptographic-invalid code; no
            // exception is expected.
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ, zd.zamanDamgasiDogrula(Encoding.UTF8.GetBytes("baska veri"), token));
            // A token whose time-stamp info (here its nonce) changed no longer matches its signed message digest.
            byte[] nonce = new TimeStampToken(new CmsSignedData(token)).TimeStampInfo.Nonce.ToByteArrayUnsigned();
            byte[] degisik = (byte[])token.Clone();
            // IndexOf returns the start of the first match of the nonce bytes in the DER token,
            // and adding Length - 1 moves to the nonce's last byte. XOR with 0x01 flips only that
            // byte's lowest bit.
            degisik[ImzaDogrulamaTests.IndexOf(degisik, nonce) + nonce.Length - 1] ^= 0x01;
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ, zd.zamanDamgasiDogrula(veri, degisik));
            // The path that takes a ready SHA-256 digest must reject the altered token in the same
            // way as the path that takes raw data.
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_KRIPTOGRAFIK_GECERSIZ, zd.zamanDamgasiDogrulaHazirOzetKullan(DigestUtilities.CalculateDigest("SHA256", veri), degisik));
            // The signer certificate read back from the token must be the CA's TSA certificate.
            Assert.Equal(TestPki.CA.Tsa.Certificate, zd.zamanDamgasiBilgileriniAl(token).getZamanDamgasiSertifikasi());
        }

        [Fact]
        public void ZamanDamgasiSunucusuReddederseVeyaUlasilamazsaHataKoduVerilir()
        {
            ZamanDamgasiNesnesi zd = ZamanDamgasi();
            // The stand-in TSA accepts SHA-2 imprints only.
            Assert.True(zd.zamanDamgasiIcinOzetAlgoritmasiBelirle(ZamanDamgasiNesnesi.WHIRLPOOL));
            // The TSA refuses the Whirlpool imprint, so creation returns null and the error code
            // reports a rejection rather than a connection failure.
            Assert.Null(zd.zamanDamgasiOlustur(veri, Tsa, "", ""));
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_HATA_REDDEDILDI, zd.zamanDamgasiIslemiHataKoduAl());

            // A new object drops the Whirlpool choice made above.
            zd = ZamanDamgasi();
            // KapaliAdres names a port that was just released, so this failure is reported with
            // the connection error code.
            Assert.Null(zd.zamanDamgasiOlustur(veri, TestPki.KapaliAdres, "", ""));
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_HATA_BAGLANTI, zd.zamanDamgasiIslemiHataKoduAl());
        }

        [Fact]
        public void ImzayaZamanDamgasiEklenirVeDogrulanir()
        {
            ZamanDamgasiNesnesi zd = ZamanDamgasi();
            byte[] imza = TestPki.Sign(YeniImzaci("Zaman Damgali"), veri, true);
            byte[] damgali = zd.imzayaZamanDamgasiEkle(imza, Tsa, "", "");
            Assert.NotNull(damgali);
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_GECERLI, zd.imzaZamanDamgasiDogrula(damgali));
            // The unstamped signature has no time-stamp to read, and the library reports this by
            // throwing MissingFieldException rather than by returning null.
            Assert.Throws<MissingFieldException>(() => zd.imzadanZamanDamgasiOku(imza));
        }

        [Fact]
        public void ZamanDamgasiSertifikasiIptalEdilmisseImzaZamanDamgasiGecersizOlur()
        {
            // A separate server with its own CA, so revoking its TSA certificate leaves the shared
            // CA's TSA usable by the other tests.
            using (TrustServer ikinci = new TrustServer(0))
            {
                ikinci.Start();
                ZamanDamgasiNesnesi zd = new ZamanDamgasiNesnesi();
                // Only the second CA's root and sub-root are trusted here. The signature itself
                // still comes from the shared CA and is never chain-checked in this test.
                Assert.True(zd.dizindenKokleriYukle(TestPki.RootsFolder(ikinci.CA.Root.Certificate, ikinci.CA.SubRoot.Certificate)));
                byte[] imza = TestPki.Sign(YeniImzaci("Iptalli TSA"), veri, true);
                // The revocation time is set five minutes in the past, so the TSA certificate is
                // already revoked when it stamps.
                ikinci.CA.Revoke(ikinci.CA.Tsa.Certificate, DateTime.UtcNow.AddMinutes(-5));
                byte[] damgali = zd.imzayaZamanDamgasiEkle(imza, ikinci.TsaUrl, "", "");
                // Stamping still succeeds. The revocation shows up only when the stamp is
                // verified, as an invalid TSA chain.
                Assert.NotNull(damgali);
                Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_ISLEMINDE_ESHS_ZINCIRI_GECERLI_DEGIL, zd.imzaZamanDamgasiDogrula(damgali));
                Assert.Equal(67, zd.eshsZinciriDogrulamaHataDetayKoduAl());
            }
        }

        [Fact]
        public void TumSeriImzalaraZamanDamgasiEklenir()
        {
            ZamanDamgasiNesnesi zd = ZamanDamgasi();
            // The counter-signature is made over the first signer of the attached signature.
            byte[] imza = TestPki.CounterSign(TestPki.Sign(YeniImzaci("Birinci"), veri, true), YeniImzaci("Ikinci"));
            byte[] damgali = zd.tumSeriImzalaraZamanDamgasiEkle(imza, Tsa, "", "");
            Assert.NotNull(damgali);
            // Only the counter-signature comes back, as a standalone signature. Verifying its time
            // stamp shows that the stamp was added to the counter-signer as well, and not only to
            // the main signer.
            byte[][] seri = DogrulamaNesnesi.imzadanSeriImzalariAl(damgali);
            Assert.Single(seri);
            Assert.Equal(ZamanDamgasiNesnesi.ZAMAN_DAMGASI_DOGRULAMA_GECERLI, zd.imzaZamanDamgasiDogrula(seri[0]));

            // Counter-signatures from two signers on one signature both stay.
            IssuedCertificate ikinci = YeniImzaci("Ikinci"), ucuncu = YeniImzaci("Ucuncu");
            // CounterSign always picks the first signer, so the second call adds a second
            // counter-signature beside the first rather than nesting it.
            byte[] ikiSayacli = zd.tumSeriImzalaraZamanDamgasiEkle(TestPki.CounterSign(TestPki.CounterSign(TestPki.Sign(YeniImzaci("Birinci"), veri, true), ikinci), ucuncu), Tsa, "", "");
            Assert.NotNull(ikiSayacli);
            // Takes the single top-level signer and collects the serial numbers of its
            // counter-signers. Both must still be present after stamping rewrites the signature.
            var sayaclar = new CmsSignedData(ikiSayacli).GetSignerInfos().GetSigners().Cast<SignerInformation>().Single()
                .GetCounterSignatures().GetSigners().Cast<SignerInformation>().Select(s => s.SignerID.SerialNumber).ToList();
            Assert.Contains(ikinci.Certificate.SerialNumber, sayaclar);
            Assert.Contains(ucuncu.Certificate.SerialNumber, sayaclar);
        }

        [Fact]
        public void OcspIleGecerliVeIptalEdilmisSertifikaAyrilir()
        {
            KokleriYukle();
            IssuedCertificate gecerli = YeniImzaci("Gecerli Ocsp");
            IssuedCertificate iptal = YeniImzaci("Iptal Ocsp");
            // Revoked one minute in the past, so the OCSP answer at query time is already
            // "revoked".
            TestPki.CA.Revoke(iptal.Certificate, DateTime.UtcNow.AddMinutes(-1));
            // The OCSP query takes the SonucBilgileri that imzaDogrula returns, so verification
            // has to run before it.
            SonucBilgileri s1 = DogrulamaNesnesi.imzaDogrula(TestPki.Sign(gecerli, veri, true));
            SonucBilgileri s2 = DogrulamaNesnesi.imzaDogrula(TestPki.Sign(iptal, veri, true));
            Assert.Equal(DogrulamaNesnesi.OCSP_SERTIFIKA_GECERLI, DogrulamaNesnesi.imzadanSertifikaOCSPSorgusuYap(s1));
            Assert.Equal(DogrulamaNesnesi.OCSP_SERTIFIKA_IPTAL_EDILMIS, DogrulamaNesnesi.imzadanSertifikaOCSPSorgusuYap(s2));
        }

        [Fact]
        public void CrlIleGecerliVeIptalEdilmisSertifikaAyrilir()
        {
            KokleriYukle();
            IssuedCertificate gecerli = YeniImzaci("Gecerli Crl");
            IssuedCertificate iptal = YeniImzaci("Iptal Crl");
            TestPki.CA.Revoke(iptal.Certificate, DateTime.UtcNow.AddMinutes(-1));
            // A new, empty folder on every run, so no CRL left over from an earlier run can be
            // found in it.
            string dizin = Path.Combine(Path.GetTempPath(), "imza-crl-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dizin);
            SonucBilgileri s1 = DogrulamaNesnesi.imzaDogrula(TestPki.Sign(gecerli, veri, true));
            SonucBilgileri s2 = DogrulamaNesnesi.imzaDogrula(TestPki.Sign(iptal, veri, true));
            Assert.Equal(DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI, DogrulamaNesnesi.dizindenCRLKontroluYap(dizin, s1));
            Assert.Equal(DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_IPTAL_EDILMIS, DogrulamaNesnesi.dizindenCRLKontroluYap(dizin, s2));
            // A distribution point written with a backslash before the file name names the same file in the folder.
            IssuedCertificate tersBolu = TestPki.Sertifika("CN=Ters Bolu Crl, C=TR", "RSA", TestPki.CA.SubRoot, TestPki.CA.SubRootCrlUrl.Replace("/crl/", "/crl\\"));
            SonucBilgileri s3 = DogrulamaNesnesi.imzaDogrula(TestPki.Sign(tersBolu, veri, true));
            Assert.Equal(DogrulamaNesnesi.CRL_KONTROLUNE_GORE_SERTIFIKA_GECERLI, DogrulamaNesnesi.dizindenCRLKontroluYap(dizin, s3));
        }

        [Fact]
        public void EksikAltKokCaIssuerAdresindenIndirilir()
        {
            // Only the root is loaded, so the signer's chain cannot reach it through the sub-root.
            KokleriYukle(TestPki.CA.Root.Certificate);
            byte[] imza = TestPki.Sign(YeniImzaci("Alt Kok Indirme"), veri, true);
            try
            {
                // Checked before download is turned on, to prove that the later success comes from
                // the download.
                Assert.Equal(DogrulamaNesnesi.IMZA_SAHIBI_SERTIFIKA_DOGRULANAMADI, DogrulamaNesnesi.imzaDogrula(imza).getImzaDogrulamaSonucu());
                // Auto-download is a static setting of DogrulamaNesnesi, so the finally block
                // turns it off again for the tests that follow.
                DogrulamaNesnesi.altKokleriOtomatikIndir(true);
                Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.imzaDogrula(imza).getImzaDogrulamaSonucu());
                // Two roots: the root loaded above plus the sub-root downloaded from the CA
                // Issuers address.
                Assert.Equal(2, DogrulamaNesnesi.yuklenmisKokSayisiAl());
            }
            finally
            {
                DogrulamaNesnesi.altKokleriOtomatikIndir(false);
            }
        }

        /// <summary>
        /// Returns an attached signature by the given signer with a signature time stamp from the
        /// shared TSA, and fails the test if stamping returns null.
        /// </summary>
        private static byte[] DamgaliImza(IssuedCertificate imzaci)
        {
            byte[] damgali = ZamanDamgasi().imzayaZamanDamgasiEkle(TestPki.Sign(imzaci, veri, true), Tsa, "", "");
            Assert.NotNull(damgali);
            return damgali;
        }

        [Fact]
        public void EsxLongYapisiOlusturulurVeDogrulanir()
        {
            // Loads the DogrulamaNesnesi roots in addition to the archive object's own folder of
            // roots.
            KokleriYukle();
            ArsivlemeNesnesi an = new ArsivlemeNesnesi();
            Assert.True(an.dizindenKokleriYukle(TestPki.RootsFolder()));
            // The messages on the assertions below add the library's error codes, so a failure
            // shows why building or verifying failed.
            byte[] esxl = an.sonImzaIcinESCXLongYapisiOlustur(DamgaliImza(YeniImzaci("Esx Long")));
            Assert.True(esxl != null, "hata kodu " + an.escxLongOlusturmaHataKoduAl());
            // false with null marks the attached case; the detached case further down passes true
            // with the data file path.
            Assert.True(ArsivlemeNesnesi.ESCXLONG_DOGRULAMA_GECERLI == an.imzaESCXLongYapisiDogrula(esxl, false, null),
                an.iptalKontrolDurumKoduAl() + " " + an.escxLongDogrulamaHataMesajiAl());
        }

        [Fact]
        public void IptalEdilmisImzaciIcinEsxLongOlusturulmaz()
        {
            ArsivlemeNesnesi an = new ArsivlemeNesnesi();
            Assert.True(an.dizindenKokleriYukle(TestPki.RootsFolder()));
            IssuedCertificate iptal = YeniImzaci("Esx Long Iptal");
            byte[] damgali = DamgaliImza(iptal);
            // Revoked after stamping and before building. The OCSP answer fetched while building
            // is then negative, and no structure is returned.
            TestPki.CA.Revoke(iptal.Certificate, DateTime.UtcNow);
            Assert.Null(an.sonImzaIcinESCXLongYapisiOlustur(damgali));
            Assert.Equal(ArsivlemeNesnesi.ESCXLONG_OLUSTURULMADI_OCSP_SORGU_SONUCU_OLUMSUZ, an.escxLongOlusturmaHataKoduAl());
            // A signature that does not carry its signer's certificate
            byte[] sertifikasiz = CmsSignedData.ReplaceCertificatesAndCrls(new CmsSignedData(DamgaliImza(YeniImzaci("Sertifikasiz"))),
                X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(new ArrayList())), null, null).GetEncoded();
            Assert.Null(an.sonImzaIcinESCXLongYapisiOlustur(sertifikasiz));
            Assert.Equal(ArsivlemeNesnesi.ESCXLONG_OLUSTURULMADI_ISLEM_SIRASINDA_HATA, an.escxLongOlusturmaHataKoduAl());
        }

        [Fact]
        public void ArsivZamanDamgasiEklenirVeDogrulanir()
        {
            KokleriYukle();
            ArsivlemeNesnesi an = new ArsivlemeNesnesi();
            Assert.True(an.dizindenKokleriYukle(TestPki.RootsFolder()));
            byte[] esxl = an.sonImzaIcinESCXLongYapisiOlustur(DamgaliImza(YeniImzaci("Arsiv")));
            Assert.NotNull(esxl);
            // Adds an archive time stamp over the ES-X-Long structure from the shared TSA.
            byte[] arsiv = an.imzaArsivYapisiOlustur(esxl, false, null, Tsa, "", "");
            Assert.True(arsiv != null, "hata kodu " + an.arsivOlusturmaHataKoduAl());
            // Exactly one archive time stamp, which is then verified at index 0.
            Assert.Equal(1, an.arsivZamanDamgasiSayisiAl(arsiv));
            Assert.Equal(ArsivlemeNesnesi.ARSIV_DOGRULAMA_GECERLI, an.arsivZamanDamgasiDogrula(arsiv, 0, false, null));
            // With an unreachable TSA, building returns null and the general processing error code
            // is set.
            Assert.Null(an.imzaArsivYapisiOlustur(esxl, false, null, TestPki.KapaliAdres, "", ""));
            Assert.Equal(ArsivlemeNesnesi.ARSIV_OLUSTURULMADI_ISLEM_SIRASINDA_HATA, an.arsivOlusturmaHataKoduAl());

            // A detached signature whose data file another program holds open for reading
            string dosya = Path.GetTempFileName();
            File.WriteAllBytes(dosya, veri);
            // false makes the signature detached, so archiving needs the data file.
            byte[] ayrikEsxl = an.sonImzaIcinESCXLongYapisiOlustur(ZamanDamgasi().imzayaZamanDamgasiEkle(TestPki.Sign(YeniImzaci("Ayrik Arsiv"), veri, false), Tsa, "", ""));
            // This open handle uses FileShare.Read, so a second open succeeds only when it is
            // read-only. Building and verifying pass only if the library opens the data file
            // read-only and does not demand exclusive access.
            using (new FileStream(dosya, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                byte[] ayrikArsiv = an.imzaArsivYapisiOlustur(ayrikEsxl, true, dosya, Tsa, "", "");
                Assert.True(ayrikArsiv != null, "hata kodu " + an.arsivOlusturmaHataKoduAl());
                Assert.Equal(ArsivlemeNesnesi.ARSIV_DOGRULAMA_GECERLI, an.arsivZamanDamgasiDogrula(ayrikArsiv, 0, true, dosya));
            }
        }
    }
}
