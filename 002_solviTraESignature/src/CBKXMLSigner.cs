using System;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.common.crypto;

namespace solviTra.ESignature
{
    /// <summary>
    /// XML dosyalarını XAdES-BES (enveloped) olarak imzalar: SignedXml ile referanslar ve SignedProperties,
    /// imza değeri karttaki imzacı (BaseSigner) ile.
    /// </summary>
    public class CBKXMLSigner
    {
        private const string XADES_NS = "http://uri.etsi.org/01903/v1.3.2#";
        private const string SHA256_URL = "http://www.w3.org/2001/04/xmlenc#sha256";
        private const string RSA_SHA256_URL = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256";

        private string gBasePath;
        private string gInvalidAlgorithms;
        private string gConfig;
        private CultureInfo gCulture;

        public CBKXMLSigner(string pBasePath, string pInvalidAlgorithms, string pConfig, CultureInfo pCulture)
        {
            gBasePath = pBasePath;
            gInvalidAlgorithms = pInvalidAlgorithms;
            gConfig = pConfig;
            gCulture = pCulture;

            // Lisans TELRATECSigner'daki gibi: zip'in ini'sindeki lisans ya da pBasePath'teki license_xml (ve varsa password_txt).
            TELRATECSigner.setLicence(pBasePath);
        }

        /// <summary>
        /// pData içindeki XML'i imzalar ve imzalı XML'i döner; imza kök öğenin son çocuğudur.
        /// </summary>
        public byte[] Sign(ECertificate pCertificate, BaseSigner pSigner, string pFilePath, byte[] pData)
        {
            XmlDocument doc = new XmlDocument();
            doc.PreserveWhitespace = true;
            using (MemoryStream ms = new MemoryStream(pData))
                doc.Load(ms);

            X509Certificate2 cert = new X509Certificate2(pCertificate.getEncoded());
            string id = Guid.NewGuid().ToString("N");

            XadesSignedXml signedXml = new XadesSignedXml(doc);
            signedXml.Signature.Id = "Signature-" + id;
            signedXml.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigExcC14NTransformUrl;
            signedXml.SignedInfo.SignatureMethod = RSA_SHA256_URL;
            signedXml.SigningKey = new CardKey();

            Reference docRef = new Reference("");
            docRef.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            docRef.AddTransform(new XmlDsigExcC14NTransform());
            docRef.DigestMethod = SHA256_URL;
            signedXml.AddReference(docRef);

            KeyInfo keyInfo = new KeyInfo();
            keyInfo.AddClause(new KeyInfoX509Data(cert));
            signedXml.KeyInfo = keyInfo;

            XmlElement qualifying = CreateQualifyingProperties(doc, cert, "Signature-" + id, "SignedProperties-" + id);
            DataObject dataObject = new DataObject();
            dataObject.Data = qualifying.SelectNodes(".");
            signedXml.AddObject(dataObject);
            signedXml.SignedPropertiesElement = (XmlElement)qualifying.FirstChild;

            Reference propRef = new Reference("#SignedProperties-" + id);
            propRef.Type = "http://uri.etsi.org/01903#SignedProperties";
            propRef.AddTransform(new XmlDsigExcC14NTransform());
            propRef.DigestMethod = SHA256_URL;
            signedXml.AddReference(propRef);

            // Referans özetleri hesaplanır; imza değeri aşağıda kart ile verilir.
            signedXml.ComputeSignature();
            XmlElement signature = signedXml.GetXml();

            XmlDocument signedInfo = new XmlDocument();
            signedInfo.PreserveWhitespace = true;
            signedInfo.LoadXml(signature["SignedInfo", SignedXml.XmlDsigNamespaceUrl].OuterXml);
            XmlDsigExcC14NTransform c14n = new XmlDsigExcC14NTransform();
            c14n.LoadInput(signedInfo);
            byte[] canonical = ((MemoryStream)c14n.GetOutput(typeof(Stream))).ToArray();
            signature["SignatureValue", SignedXml.XmlDsigNamespaceUrl].InnerText = Convert.ToBase64String(pSigner.sign(canonical));

            doc.DocumentElement.AppendChild(doc.ImportNode(signature, true));
            return Encoding.UTF8.GetBytes(doc.OuterXml);
        }

        private static XmlElement CreateQualifyingProperties(XmlDocument doc, X509Certificate2 cert, string pSignatureId, string pSignedPropertiesId)
        {
            XmlElement qualifying = doc.CreateElement("xades", "QualifyingProperties", XADES_NS);
            qualifying.SetAttribute("Target", "#" + pSignatureId);
            XmlElement signedProperties = Append(qualifying, "SignedProperties", XADES_NS);
            signedProperties.SetAttribute("Id", pSignedPropertiesId);
            XmlElement signatureProperties = Append(signedProperties, "SignedSignatureProperties", XADES_NS);
            Append(signatureProperties, "SigningTime", XADES_NS).InnerText = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            XmlElement signingCertificate = Append(signatureProperties, "SigningCertificate", XADES_NS);
            XmlElement certElement = Append(signingCertificate, "Cert", XADES_NS);
            XmlElement certDigest = Append(certElement, "CertDigest", XADES_NS);
            Append(certDigest, "DigestMethod", SignedXml.XmlDsigNamespaceUrl).SetAttribute("Algorithm", SHA256_URL);
            using (SHA256 sha = SHA256.Create())
                Append(certDigest, "DigestValue", SignedXml.XmlDsigNamespaceUrl).InnerText = Convert.ToBase64String(sha.ComputeHash(cert.RawData));
            XmlElement issuerSerial = Append(certElement, "IssuerSerial", XADES_NS);
            // RFC 2253 (RDN'ler sondan başa, "," ile) her platformda aynı: X509Certificate2.Issuer platformun biçimindedir.
            Append(issuerSerial, "X509IssuerName", SignedXml.XmlDsigNamespaceUrl).InnerText =
                new Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(cert.RawData).IssuerDN.ToString(true, Org.BouncyCastle.Asn1.X509.X509Name.RFC2253Symbols);
            Append(issuerSerial, "X509SerialNumber", SignedXml.XmlDsigNamespaceUrl).InnerText =
                new System.Numerics.BigInteger(HexToBytesLittleEndian(cert.SerialNumber)).ToString();
            return qualifying;
        }

        private static XmlElement Append(XmlElement pParent, string pName, string pNamespace)
        {
            string prefix = pNamespace == XADES_NS ? "xades" : "ds";
            XmlElement element = pParent.OwnerDocument.CreateElement(prefix, pName, pNamespace);
            pParent.AppendChild(element);
            return element;
        }

        /// <summary>
        /// Seri numarası (büyük uçtan onaltılık) → işaretsiz küçük uçtan bayt dizisi
        /// </summary>
        private static byte[] HexToBytesLittleEndian(string pHex)
        {
            byte[] bytes = new byte[pHex.Length / 2 + 1];
            for (int i = 0; i < pHex.Length / 2; i++)
                bytes[i] = Convert.ToByte(pHex.Substring(pHex.Length - 2 * (i + 1), 2), 16);
            return bytes;
        }

        /// <summary>
        /// SignedProperties imza içindeki nesnede durduğundan, belge henüz imzayı içermezken de bulunur.
        /// </summary>
        private class XadesSignedXml : SignedXml
        {
            public XmlElement SignedPropertiesElement;

            public XadesSignedXml(XmlDocument pDocument) : base(pDocument)
            {
            }

            public override XmlElement GetIdElement(XmlDocument document, string idValue)
            {
                XmlElement element = base.GetIdElement(document, idValue);
                if (element == null && SignedPropertiesElement != null && SignedPropertiesElement.GetAttribute("Id") == idValue)
                    return SignedPropertiesElement;
                return element;
            }
        }

        /// <summary>
        /// Anahtarı kartta kalan RSA: SignedXml yalnızca referans özetlerini hesaplasın diye; imza değeri kartla yeniden verilir.
        /// </summary>
        private class CardKey : RSA
        {
            public CardKey()
            {
                KeySizeValue = 2048;
                LegalKeySizesValue = new KeySizes[] { new KeySizes(2048, 2048, 0) };
            }

            public override RSAParameters ExportParameters(bool includePrivateParameters)
            {
                throw new CryptographicException("Anahtar kartta.");
            }

            public override void ImportParameters(RSAParameters parameters)
            {
                throw new CryptographicException("Anahtar kartta.");
            }

            public override byte[] DecryptValue(byte[] rgb)
            {
                return new byte[0];
            }

            public override byte[] EncryptValue(byte[] rgb)
            {
                return new byte[0];
            }

            public override byte[] SignHash(byte[] hash, HashAlgorithmName hashAlgorithm, RSASignaturePadding padding)
            {
                return new byte[0];
            }
        }
    }
}
