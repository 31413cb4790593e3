/*
 * Checks that the qualified and financial-seal filters of SmartCardManager each keep only their
 * own certificate from a mixed list. A plain certificate, a seal with a certificate-policy OID and
 * the qualified QC-compliance certificate are compared by raw DER bytes.
 */
using System.Collections.Generic;
using System.Linq;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.X509.Qualified;
using Xunit;

namespace solviTra.ESignature.Tests
{
    public class SmartCardManagerTests
    {
        [Fact]
        public void QualifiedAndFinancialSealFiltersPickTheirOwnCertificates()
        {
            byte[] qualified = SigningPki.Qualified.Certificate.GetEncoded();
            byte[] seal = SigningPki.CA.IssueCertificate("CN=Test Kurum Mali Muhur, SERIALNUMBER=1234567890, C=TR", g =>
                g.AddExtension(X509Extensions.CertificatePolicies, false, new DerSequence(new PolicyInformation(new DerObjectIdentifier("2.16.792.1.2.1.1.5.7.50.1"))))).Certificate.GetEncoded();
            byte[] plain = SigningPki.CA.IssueCertificate("CN=Basit Sertifika, C=TR").Certificate.GetEncoded();
            // The plain certificate comes first and each wanted one sits among the others, so each
            // filter has to skip entries rather than take the first one.
            List<byte[]> card = new List<byte[]> { plain, seal, qualified };

            Assert.Equal(new[] { qualified }, SmartCardManager.GetQualifiedCertificates(card).Select(c => c.RawData));
            Assert.Equal(new[] { seal }, SmartCardManager.GetFinancialSealCertificates(card).Select(c => c.RawData));
        }
    }
}
