/*
 * Tests the signing jobs of TELRATECSigner against virtual PKCS#12 cards and the test PKI in
 * SigningPki. Each test first puts fresh cards in the card folder and gets a signer, then signs,
 * counter-signs or time-stamps. The result is checked with BouncyCastle CMS parsing and with
 * DogrulamaNesnesi verification. The sign mode is a static field on TELRATECUtilities that each
 * test sets before signing, so tests depend on the assembly-wide setting that turns off parallel
 * runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using ImzaDogrulamaKutuphanesi;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using TrustServices;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.common.crypto;
using Xunit;

namespace solviTra.ESignature.Tests
{
    /// <summary>The signing jobs of TELRATECSigner with a virtual card, started behind the licence check.</summary>
    public class SigningJobsTests
    {
        /// <summary>
        /// A minimal PDF (catalog, trailer, EOF marker) used as content; its bytes are compared
        /// back after verification, so it must stay unchanged.
        /// </summary>
        private static readonly byte[] pdf = Encoding.ASCII.GetBytes("%PDF-1.4\n1 0 obj<</Type/Catalog>>endobj\ntrailer<</Root 1 0 R>>\n%%EOF\n");

        /// <summary>
        /// PARAM_signMode is global static state read by Sign, so it is set right before every
        /// call. A value left over from an earlier test would otherwise pick the wrong mode.
        /// </summary>
        private static byte[] Sign(TELRATECSigner signer, byte[] content, string signMode, ref string err)
        {
            TELRATECUtilities.PARAM_signMode = signMode;
            return signer.Sign(content, SigningPki.Pin, 0, "belge.pdf", ref err);
        }

        /// <summary>
        /// Single() throws unless the CMS has exactly one top-level SignerInfo, so callers also
        /// assert that counter-signing added no second parallel signer.
        /// </summary>
        private static SignerInformation OnlySigner(byte[] cms)
        {
            return new CmsSignedData(cms).GetSignerInfos().GetSigners().Cast<SignerInformation>().Single();
        }

        [Fact]
        public void SignerControlLogsInWithTheRightPinAndNamesWrongPinAndRemovedCard()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            TELRATECSigner signer = SigningPki.SignerBehindLicence();
            ECertificate cert = null;
            BaseSigner baseSigner = null;
            string err = "";

            // With the card PIN the control succeeds and fills both out parameters; the returned
            // certificate must be byte-equal to the one stored on the card.
            Assert.True(signer.SignerControl(SigningPki.Pin, 0, ref cert, ref baseSigner, ref err));
            Assert.Equal(SigningPki.Qualified.Certificate.GetEncoded(), cert.getEncoded());
            Assert.NotNull(baseSigner);

            // A wrong PIN returns false and sets the wrong-PIN message in err.
            Assert.False(signer.SignerControl("0000", 0, ref cert, ref baseSigner, ref err));
            Assert.Equal("Hatalı PIN girdiniz.Lütfen geçerli bir PIN giriniz ve tekrar deneyiniz!", err);

            // Emptying the card folder simulates a removed token, which yields the connection
            // error below rather than the PIN error.
            foreach (string card in Directory.GetFiles(SmartCard.CardTerminals.CardFolder))
                File.Delete(card);
            Assert.False(signer.SignerControl(SigningPki.Pin, 0, ref cert, ref baseSigner, ref err));
            Assert.Equal("E-imza token bağlantısını kontrol ediniz ve tekrar deneyiniz", err);
        }

        [Fact]
        public void AttachedSignatureOfAPdfIsVerifiedBy004()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            // Clears the roots already loaded into DogrulamaNesnesi and loads the test root and
            // sub-root, so the chain of the card certificate can be built.
            SigningPki.TrustRootsIn004();
            string err = "";
            byte[] signature = Sign(SigningPki.SignerBehindLicence(), pdf, "1", ref err);

            Assert.True(signature != null, err);
            SonucBilgileri result = DogrulamaNesnesi.imzaDogrula(signature);
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, result.getImzaDogrulamaSonucu());
            // Getting the original bytes back from the signature shows that sign mode "1" embeds
            // the content.
            Assert.Equal(pdf, DogrulamaNesnesi.imzadanOrijinalVeriAl(result));
            Assert.Equal("Ayse Yilmaz", DogrulamaNesnesi.sertifikadanIsimAl(result));
        }

        [Fact]
        public void DetachedSignatureOfAPdfIsVerifiedBy004AgainstTheFile()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            SigningPki.TrustRootsIn004();
            string err = "";
            byte[] signature = Sign(SigningPki.SignerBehindLicence(), pdf, "", ref err);

            Assert.True(signature != null, err);
            // A null SignedContent shows that an empty sign mode produces a detached signature.
            Assert.Null(new CmsSignedData(signature).SignedContent);
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.ayrikImzaDogrula(signature, pdf).getImzaDogrulamaSonucu());
            // The same signature checked against other bytes must come out invalid, so the check
            // really binds the file content.
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERSIZ, DogrulamaNesnesi.ayrikImzaDogrula(signature, Encoding.ASCII.GetBytes("%PDF-1.4 baska")).getImzaDogrulamaSonucu());
        }

        [Fact]
        public void SigningASignedFileAddsACounterSignature()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            SigningPki.TrustRootsIn004();
            TELRATECSigner signer = SigningPki.SignerBehindLicence();
            string err = "";
            byte[] first = Sign(signer, pdf, "1", ref err);
            // Signing an already signed CMS again adds a counter-signature instead of a second
            // top-level signer: the top signer keeps the first signature value and gains exactly
            // one counter-signer.
            byte[] second = Sign(signer, first, "1", ref err);

            Assert.True(second != null, err);
            SignerInformation top = OnlySigner(second);
            Assert.Equal(OnlySigner(first).GetSignature(), top.GetSignature());
            Assert.Single(top.GetCounterSignatures().GetSigners());
            // The serial (counter) signatures taken out of the file are checked on their own as
            // well as the whole file.
            byte[][] serial = DogrulamaNesnesi.imzadanSeriImzalariAl(second);
            Assert.Single(serial);
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.imzaDogrula(serial[0]).getImzaDogrulamaSonucu());
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.imzaDogrula(second).getImzaDogrulamaSonucu());

            // The card moved to another reader: the first attempt fails, the retry on the card opened anew still counter-signs.
            File.Move(Directory.GetFiles(SmartCard.CardTerminals.CardFolder).Single(), Path.Combine(SmartCard.CardTerminals.CardFolder, "kart9.p12"));
            // Signs the once-signed file again after the card file was renamed from kart0 to
            // kart9.
            byte[] retried = Sign(signer, first, "1", ref err);
            Assert.True(retried != null, err);
            Assert.Single(OnlySigner(retried).GetCounterSignatures().GetSigners());
        }

        [Fact]
        public void AWrongPinIsNotSentToTheCardAgain()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            // The manager instance is captured before signing so it can be compared by reference
            // afterwards.
            SmartCardManager card = SmartCardManager.getInstance(0, false);
            string err = "";
            TELRATECUtilities.PARAM_signMode = "1";

            // A wrong PIN makes Sign return null and set the wrong-PIN message.
            Assert.Null(SigningPki.SignerBehindLicence().Sign(pdf, "0000", 0, "belge.pdf", ref err));
            Assert.Equal("Hatalı PIN girdiniz.Lütfen geçerli bir PIN giriniz ve tekrar deneyiniz!", err);
            // No retry: the card is not opened anew for a second login with the same PIN.
            Assert.Same(card, SmartCardManager.getInstance(0, false));
        }

        [Fact]
        public void SignerCertificateThatIsRevokedIsNotUsed()
        {
            // The certificate carries the QC compliance statement like Qualified does, so it is
            // picked as a signing certificate and its revocation is what gets tested.
            IssuedCertificate revoked = SigningPki.CA.IssueCertificate("CN=Iptal Edilmis, SERIALNUMBER=22222222222, C=TR", g =>
                g.AddExtension(Org.BouncyCastle.Asn1.X509.X509Extensions.QCStatements, false,
                    new DerSequence(new Org.BouncyCastle.Asn1.X509.Qualified.QCStatement(Org.BouncyCastle.Asn1.X509.Qualified.EtsiQCObjectIdentifiers.IdEtsiQcsQcCompliance))));
            // The revocation time is five minutes in the past, so it comes before the signing
            // time.
            SigningPki.CA.Revoke(revoked.Certificate, DateTime.UtcNow.AddMinutes(-5));
            SigningPki.InsertCards(revoked);
            string err = "";

            Assert.Null(Sign(SigningPki.SignerBehindLicence(), pdf, "1", ref err));
            Assert.Contains("iptal", err);
        }

        [Fact]
        public void TimestampAndESXLongThroughTheEsyaPath()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            TELRATECSigner signer = SigningPki.SignerBehindLicence();
            string err = "";
            byte[] signature = Sign(signer, pdf, "2", ref err);
            byte[] upgraded = null;

            Assert.True(signer.AddTimeStampAndConvertToESXLong(signature, pdf, SigningPki.Server.TsaUrl, "", "", "SHA256", true, ref upgraded, ref err), err);
            SignerInformation s = OnlySigner(upgraded);
            Org.BouncyCastle.Asn1.Cms.AttributeTable unsigned = s.UnsignedAttributes;
            // All five unsigned attributes of an ES-X-Long signer must be present: the signature
            // timestamp, the certificate and revocation references, and the certificate and
            // revocation values.
            foreach (DerObjectIdentifier id in new[] { PkcsObjectIdentifiers.IdAASignatureTimeStampToken, PkcsObjectIdentifiers.IdAAEtsCertificateRefs,
                PkcsObjectIdentifiers.IdAAEtsRevocationRefs, PkcsObjectIdentifiers.IdAAEtsCertValues, PkcsObjectIdentifiers.IdAAEtsRevocationValues })
                Assert.NotNull(unsigned[id]);
            TimeStampToken token = new TimeStampToken(new CmsSignedData(unsigned[PkcsObjectIdentifiers.IdAASignatureTimeStampToken].AttrValues[0].GetEncoded()));
            // The timestamp's message imprint must equal SHA-256 over the signature value, so it
            // covers this signer's signature and not the content.
            Assert.Equal(DigestUtilities.CalculateDigest("SHA-256", s.GetSignature()), token.TimeStampInfo.GetMessageImprintDigest());
            Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.ayrikImzaDogrula(upgraded, pdf).getImzaDogrulamaSonucu());

            // A signer already in ES-X-Long is passed over, so converting again changes nothing.
            byte[] again = null;
            // Running the conversion on its own output must return identical bytes.
            Assert.True(signer.AddTimeStampAndConvertToESXLong(upgraded, pdf, SigningPki.Server.TsaUrl, "", "", "SHA256", true, ref again, ref err), err);
            Assert.Equal(upgraded, again);
        }

        [Fact]
        public void TimestampThroughThe004PathForTurktrustHosts()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            TELRATECSigner signer = SigningPki.SignerBehindLicence();
            string err = "";
            // The inner Sign makes an attached signature; the outer one counter-signs it, giving a
            // file with one top signer and one counter-signer.
            byte[] counterSigned = Sign(signer, Sign(signer, pdf, "1", ref err), "1", ref err);
            byte[] stamped = null;

            Assert.True(signer.AddTimeStampAndConvertToESXLong(counterSigned, null, SigningPki.Server.BaseUrl + "turktrust/tsa", "", "", "SHA256", true, ref stamped, ref err), err);
            // The timestamp token is expected on the counter-signer.
            SignerInformation counter = OnlySigner(stamped).GetCounterSignatures().GetSigners().Cast<SignerInformation>().Single();
            Assert.NotNull(counter.UnsignedAttributes[PkcsObjectIdentifiers.IdAASignatureTimeStampToken]);
        }

        [Fact]
        public void ExpiredSignerCertificateGetsNoTimestamp()
        {
            IssuedCertificate expired = SigningPki.CA.IssueCertificate("CN=Suresi Dolmus, SERIALNUMBER=33333333333, C=TR", g =>
            {
                // The validity window ended one day ago, so the certificate is already expired
                // when the timestamp is requested.
                g.SetNotBefore(DateTime.UtcNow.AddDays(-30));
                g.SetNotAfter(DateTime.UtcNow.AddDays(-1));
            });
            // The signature is built straight with BouncyCastle, because the card signing path is
            // not used to produce it; it is attached (encapsulate true) and carries the
            // certificate.
            CmsSignedDataGenerator generator = new CmsSignedDataGenerator();
            generator.AddSigner(expired.PrivateKey, expired.Certificate, CmsSignedGenerator.DigestSha256);
            generator.AddCertificates(Org.BouncyCastle.X509.Store.X509StoreFactory.Create("Certificate/Collection",
                new Org.BouncyCastle.X509.Store.X509CollectionStoreParameters(new[] { expired.Certificate })));
            byte[] signature = generator.Generate(new CmsProcessableByteArray(pdf), true).GetEncoded();
            string err = "";
            byte[] stamped = null;

            // The conversion must fail, set an error starting with the expired-certificate text,
            // and leave the output null.
            Assert.False(SigningPki.SignerBehindLicence().AddTimeStampAndConvertToESXLong(signature, null, SigningPki.Server.TsaUrl, "", "", "SHA256", true, ref stamped, ref err));
            Assert.StartsWith("TELRATEC: Certificate expired.", err);
            Assert.Null(stamped);
        }
    }
}
