using System.Globalization;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.common.crypto;
using Xunit;

namespace solviTra.ESignature.Tests
{
    public class XmlSigningTests
    {
        [Fact]
        public void XmlFileSignedWithTheCardPassesTheSignedXmlCheck()
        {
            SigningPki.InsertCards(SigningPki.Qualified);
            ECertificate cert = null;
            BaseSigner signer = null;
            string err = "";
            Assert.True(SigningPki.SignerBehindLicence().SignerControl(SigningPki.Pin, 0, ref cert, ref signer, ref err), err);
            string dir = SigningPki.NewFolder("xml");
            string path = Path.Combine(dir, "fatura.xml");
            byte[] xml = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\"?><Fatura><Tutar>100</Tutar></Fatura>");
            File.WriteAllBytes(path, xml);

            byte[] signed = new CBKXMLSigner(dir, "SHA1,MD5", "<config/>", new CultureInfo("tr-TR")).Sign(cert, signer, path, xml);

            XmlDocument doc = new XmlDocument();
            doc.PreserveWhitespace = true;
            doc.LoadXml(Encoding.UTF8.GetString(signed));
            Assert.True(Check(doc, cert));
            doc.GetElementsByTagName("Tutar")[0].InnerText = "900";
            Assert.False(Check(doc, cert));
        }

        private static bool Check(XmlDocument doc, ECertificate cert)
        {
            SignedXml signedXml = new SignedXml(doc);
            signedXml.LoadXml((XmlElement)doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
            return signedXml.CheckSignature(new X509Certificate2(cert.getEncoded()), true);
        }
    }
}
