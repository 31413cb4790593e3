// Stand-in for the TÜBİTAK ESYA API (tr.gov.tubitak.uekae.esya.api.certificate.validation.*): the validation
// policy read from the certval-policy XML, the trusted-certificates folders it names, and the check of a
// signer's chain against them (validity, signatures, trusted root, revocation from the CRL or OCSP address in
// each certificate), with BouncyCastle.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Extension;
using tr.gov.tubitak.uekae.esya.api.certificate.validation.policy;
using tr.gov.tubitak.uekae.esya.api.cmssignature.validation;
using I18n = tr.gov.tubitak.uekae.esya.api.common.bundle.I18nSettings;

namespace tr.gov.tubitak.uekae.esya.api.certificate.validation.policy
{
    public class ValidationPolicy
    {
        private readonly FindingPolicy mFindingPolicy = new FindingPolicy();

        public FindingPolicy bulmaPolitikasiAl()
        {
            return mFindingPolicy;
        }
    }

    public class FindingPolicy
    {
        private readonly List<Dictionary<string, object>> mTrustedFinders = new List<Dictionary<string, object>>();

        /// <summary>Trusted certificates are looked for in the folder given as "dizin".</summary>
        public void addTrustedCertificateFinder(string aClassName, Dictionary<string, object> aParams)
        {
            mTrustedFinders.Add(aParams);
        }

        internal List<X509Certificate> findTrustedCertificates()
        {
            List<X509Certificate> found = new List<X509Certificate>();
            foreach (Dictionary<string, object> finder in mTrustedFinders)
            {
                object folder;
                if (!finder.TryGetValue("dizin", out folder) || folder == null || !Directory.Exists(folder.ToString()))
                    continue;
                foreach (string file in Directory.GetFiles(folder.ToString(), "*", SearchOption.AllDirectories))
                {
                    try
                    {
                        foreach (X509Certificate c in new X509CertificateParser().ReadCertificates(File.ReadAllBytes(file)))
                            found.Add(c);
                    }
                    catch (Exception) { }
                }
            }
            return found;
        }
    }

    public static class PolicyReader
    {
        /// <summary>Reads the trusted-certificate finders (elements with a class attribute and param name/value children).</summary>
        public static ValidationPolicy readValidationPolicy(Stream aPolicy)
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(aPolicy);
            ValidationPolicy policy = new ValidationPolicy();
            foreach (XmlElement finder in doc.SelectNodes("//*[@class]"))
            {
                string className = finder.GetAttribute("class");
                if (!className.Contains("TrustedCertificateFinder"))
                    continue;
                Dictionary<string, object> parameters = new Dictionary<string, object>();
                foreach (XmlElement param in finder.GetElementsByTagName("param"))
                    parameters[param.GetAttribute("name")] = param.GetAttribute("value");
                policy.bulmaPolitikasiAl().addTrustedCertificateFinder(className, parameters);
            }
            return policy;
        }
    }
}

namespace tr.gov.tubitak.uekae.esya.api.certificate.validation
{
    public class CertStatusInfo
    {
        private readonly string mMessage;

        internal CertStatusInfo(string aMessage)
        {
            mMessage = aMessage;
        }

        public string getDetailedMessage()
        {
            return mMessage;
        }
    }

    /// <summary>A validated chain: the certificates from the signer up to the trusted root, and for each
    /// certificate below the root the CRL (X509Crl) or OCSP answer (BasicOcspResp) that showed it unrevoked.</summary>
    internal class CertificateChain
    {
        internal readonly List<X509Certificate> Certificates = new List<X509Certificate>();
        internal readonly List<object> Revocations = new List<object>();
    }

    internal static class CertificateValidator
    {
        internal static CertificateChain validate(X509Certificate aCertificate, ValidationPolicy aPolicy, IEnumerable<X509Certificate> aOtherCertificates, DateTime aTime)
        {
            if (aPolicy == null)
                fail("Sertifika doğrulama politikası verilmedi.", "No certificate validation policy was given.");
            List<X509Certificate> trusted = aPolicy.bulmaPolitikasiAl().findTrustedCertificates();
            List<X509Certificate> candidates = trusted.Concat(aOtherCertificates ?? new X509Certificate[0]).ToList();
            CertificateChain chain = new CertificateChain();
            X509Certificate current = aCertificate;
            for (int depth = 0; depth < 10; depth++)
            {
                chain.Certificates.Add(current);
                try
                {
                    current.CheckValidity(aTime);
                }
                catch (Exception)
                {
                    fail("Sertifika geçerlilik süresi dışında: " + current.SubjectDN, "Certificate is outside its validity period: " + current.SubjectDN);
                }
                if (current.SubjectDN.Equivalent(current.IssuerDN) && verifies(current, current))
                {
                    if (trusted.Any(t => t.Equals(current)))
                        return chain;
                    fail("Kök sertifika güvenilir değil: " + current.SubjectDN, "Root certificate is not trusted: " + current.SubjectDN);
                }
                X509Certificate issuer = candidates.FirstOrDefault(c => c.SubjectDN.Equivalent(current.IssuerDN) && verifies(current, c));
                if (issuer == null)
                    fail("Sertifika zinciri kurulamadı, SM sertifikası bulunamadı: " + current.IssuerDN, "Certificate chain could not be built, issuer not found: " + current.IssuerDN);
                chain.Revocations.Add(checkRevocation(current, issuer));
                current = issuer;
            }
            fail("Sertifika zinciri çok uzun.", "Certificate chain is too long.");
            return null;
        }

        private static bool verifies(X509Certificate aCertificate, X509Certificate aIssuer)
        {
            try
            {
                aCertificate.Verify(aIssuer.GetPublicKey());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Finds the revocation status from the certificate's CRL distribution point, else from its OCSP address.</summary>
        private static object checkRevocation(X509Certificate aCertificate, X509Certificate aIssuer)
        {
            foreach (string url in crlAddresses(aCertificate))
            {
                X509Crl crl;
                try
                {
                    crl = new X509CrlParser().ReadCrl(Http.send(url, null, null));
                    crl.Verify(aIssuer.GetPublicKey());
                }
                catch (Exception)
                {
                    continue;
                }
                if (crl.IsRevoked(aCertificate))
                    fail("Sertifika iptal edilmiş: " + aCertificate.SubjectDN, "Certificate is revoked: " + aCertificate.SubjectDN);
                return crl;
            }
            foreach (string url in ocspAddresses(aCertificate))
            {
                BasicOcspResp basic;
                SingleResp single;
                try
                {
                    OcspReqGenerator generator = new OcspReqGenerator();
                    generator.AddRequest(new CertificateID(CertificateID.HashSha1, aIssuer, aCertificate.SerialNumber));
                    OcspResp response = new OcspResp(Http.send(url, "application/ocsp-request", generator.Generate().GetEncoded()));
                    if (response.Status != OcspRespStatus.Successful)
                        continue;
                    basic = (BasicOcspResp)response.GetResponseObject();
                    X509Certificate responder = basic.GetCerts().FirstOrDefault(c => verifies(c, aIssuer)) ?? aIssuer;
                    if (!basic.Verify(responder.GetPublicKey()))
                        continue;
                    single = basic.Responses.First(r => r.GetCertID().SerialNumber.Equals(aCertificate.SerialNumber));
                }
                catch (Exception)
                {
                    continue;
                }
                if (single.GetCertStatus() != null)
                    fail("Sertifika iptal edilmiş: " + aCertificate.SubjectDN, "Certificate is revoked: " + aCertificate.SubjectDN);
                return basic;
            }
            fail("Sertifika iptal bilgisine ulaşılamadı: " + aCertificate.SubjectDN, "Revocation status could not be found: " + aCertificate.SubjectDN);
            return null;
        }

        private static IEnumerable<string> crlAddresses(X509Certificate aCertificate)
        {
            Asn1OctetString ext = aCertificate.GetExtensionValue(X509Extensions.CrlDistributionPoints);
            if (ext == null)
                yield break;
            foreach (DistributionPoint point in CrlDistPoint.GetInstance(X509ExtensionUtilities.FromExtensionValue(ext)).GetDistributionPoints())
            {
                if (point.DistributionPointName == null || point.DistributionPointName.PointType != DistributionPointName.FullName)
                    continue;
                foreach (GeneralName name in GeneralNames.GetInstance(point.DistributionPointName.Name).GetNames())
                    if (name.TagNo == GeneralName.UniformResourceIdentifier)
                        yield return DerIA5String.GetInstance(name.Name).GetString();
            }
        }

        private static IEnumerable<string> ocspAddresses(X509Certificate aCertificate)
        {
            Asn1OctetString ext = aCertificate.GetExtensionValue(X509Extensions.AuthorityInfoAccess);
            if (ext == null)
                yield break;
            foreach (AccessDescription access in AuthorityInformationAccess.GetInstance(X509ExtensionUtilities.FromExtensionValue(ext)).GetAccessDescriptions())
                if (access.AccessMethod.Equals(AccessDescription.IdADOcsp) && access.AccessLocation.TagNo == GeneralName.UniformResourceIdentifier)
                    yield return DerIA5String.GetInstance(access.AccessLocation.Name).GetString();
        }

        internal static void fail(string aTurkish, string aEnglish)
        {
            throw new CertificateValidationException(new CertStatusInfo(I18n.text(aTurkish, aEnglish)));
        }
    }

    internal static class Http
    {
        /// <summary>GET when aBody is null, else POST of aBody with aContentType; gives the response body.</summary>
        internal static byte[] send(string aUrl, string aContentType, byte[] aBody)
        {
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(aUrl);
            request.KeepAlive = false;
            if (aBody != null)
            {
                request.Method = "POST";
                request.ContentType = aContentType;
                request.ContentLength = aBody.Length;
                using (Stream s = request.GetRequestStream())
                    s.Write(aBody, 0, aBody.Length);
            }
            using (WebResponse response = request.GetResponse())
            using (Stream s = response.GetResponseStream())
            using (MemoryStream ms = new MemoryStream())
            {
                s.CopyTo(ms);
                return ms.ToArray();
            }
        }
    }
}
