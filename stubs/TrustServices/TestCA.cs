// Stand-in for the certificate authority behind outside trust services (timestamp authority,
// OCSP responders, CRL distribution points, CA-issuer addresses): a small RSA test CA with a root,
// a sub-root, a TSA certificate and OCSP responder certificates, whose certificates carry URLs
// pointing at this stand-in on 127.0.0.1.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Ocsp;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Extension;

namespace TrustServices
{
    /// <summary>A certificate and its private key.</summary>
    public class IssuedCertificate
    {
        public X509Certificate Certificate;
        public AsymmetricKeyParameter PrivateKey;

        public IssuedCertificate(X509Certificate certificate, AsymmetricKeyParameter privateKey)
        {
            Certificate = certificate;
            PrivateKey = privateKey;
        }
    }

    /// <summary>
    /// The test CA: root (no AIA, no CDP), sub-root under it, the TSA certificate and end-entity
    /// certificates under the sub-root, one OCSP responder certificate per CA,
    /// and the revocation list of each CA.
    /// </summary>
    public class TestCA
    {
        private static readonly SecureRandom random = new SecureRandom();
        private readonly string baseUrl;
        private readonly Dictionary<string, DateTime> revoked = new Dictionary<string, DateTime>();
        private readonly string folder;

        public IssuedCertificate Root { get; private set; }
        public IssuedCertificate SubRoot { get; private set; }
        public IssuedCertificate Tsa { get; private set; }
        public IssuedCertificate RootOcspResponder { get; private set; }
        public IssuedCertificate SubRootOcspResponder { get; private set; }

        /// <summary>URLs in the certificates start with baseUrl (e.g. http://127.0.0.1:8089/).
        /// With a folder, the keys and revocations are kept there and reused on the next start.</summary>
        public TestCA(string baseUrl, string folder = null)
        {
            this.baseUrl = baseUrl.TrimEnd('/') + "/";
            this.folder = folder;
            if (folder != null && File.Exists(Path.Combine(folder, "ca.p12")))
                Load();
            else
                Create();
        }

        public string OcspUrl { get { return baseUrl + "ocsp"; } }
        public string TsaUrl { get { return baseUrl + "tsa"; } }
        public string RootCrlUrl { get { return baseUrl + "crl/root.crl"; } }
        public string SubRootCrlUrl { get { return baseUrl + "crl/subroot.crl"; } }
        public string RootCertUrl { get { return baseUrl + "ca/root.cer"; } }
        public string SubRootCertUrl { get { return baseUrl + "ca/subroot.cer"; } }

        private void Create()
        {
            AsymmetricCipherKeyPair rootKeys = NewKeyPair();
            // Names are written CN first (RFC 2253 order) and encoded C first, as certificate authorities encode them.
            X509Name rootName = new X509Name(true, "CN=Test Kok ESHS, O=Test ESHS, C=TR");
            Root = new IssuedCertificate(Build(rootName, rootName, rootKeys.Public, rootKeys.Private, 20, true, null, null, null), rootKeys.Private);
            SubRoot = Issue(Root, "CN=Test Alt ESHS, O=Test ESHS, C=TR", true, RootCertUrl, RootCrlUrl, null);
            Tsa = Issue(SubRoot, "CN=Test Zaman Damgasi, O=Test ESHS, C=TR", false, SubRootCertUrl, SubRootCrlUrl, g =>
            {
                g.AddExtension(X509Extensions.ExtendedKeyUsage, true, new ExtendedKeyUsage(KeyPurposeID.IdKPTimeStamping));
                g.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.DigitalSignature | KeyUsage.NonRepudiation));
            });
            RootOcspResponder = IssueResponder(Root, RootCrlUrl);
            SubRootOcspResponder = IssueResponder(SubRoot, SubRootCrlUrl);
            Save();
        }

        /// <summary>A responder certificate issued by the CA itself, without id-pkix-ocsp-nocheck: its
        /// own status is taken from the CA's CRL (which then covers the TSA certificate too).</summary>
        private IssuedCertificate IssueResponder(IssuedCertificate ca, string crlUrl)
        {
            AsymmetricCipherKeyPair keys = NewKeyPair();
            X509Name name = new X509Name(true, "CN=Test OCSP " + ca.Certificate.SubjectDN.GetValueList(X509Name.CN)[0] + ", O=Test ESHS, C=TR");
            return new IssuedCertificate(Build(name, ca.Certificate.SubjectDN, keys.Public, ca.PrivateKey, 5, false, null, crlUrl, g =>
            {
                g.AddExtension(X509Extensions.ExtendedKeyUsage, true, new ExtendedKeyUsage(KeyPurposeID.IdKPOcspSigning));
            }), keys.Private);
        }

        /// <summary>Issues an end-entity certificate under the sub-root, with AIA (OCSP and CA issuer)
        /// and CRL distribution point URLs pointing at this stand-in. subjectDn is an X.509 name such as
        /// "CN=Ad Soyad, SERIALNUMBER=12345678901, C=TR"; extensions adds or replaces extensions
        /// (default KeyUsage: digitalSignature, nonRepudiation).</summary>
        public IssuedCertificate IssueCertificate(string subjectDn, Action<X509V3CertificateGenerator> extensions = null)
        {
            return Issue(SubRoot, subjectDn, false, SubRootCertUrl, SubRootCrlUrl, g =>
            {
                if (extensions != null) extensions(g);
                try
                {
                    g.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.DigitalSignature | KeyUsage.NonRepudiation));
                }
                catch (ArgumentException)
                {
                    // the caller gave its own KeyUsage
                }
            });
        }

        private IssuedCertificate Issue(IssuedCertificate ca, string subjectDn, bool isCa, string caIssuersUrl, string crlUrl, Action<X509V3CertificateGenerator> extensions)
        {
            AsymmetricCipherKeyPair keys = NewKeyPair();
            X509Certificate cert = Build(new X509Name(true, subjectDn), ca.Certificate.SubjectDN, keys.Public, ca.PrivateKey, isCa ? 10 : 2, isCa, caIssuersUrl, crlUrl, extensions);
            return new IssuedCertificate(cert, keys.Private);
        }

        private X509Certificate Build(X509Name subject, X509Name issuer, AsymmetricKeyParameter publicKey, AsymmetricKeyParameter signingKey,
            int years, bool isCa, string caIssuersUrl, string crlUrl, Action<X509V3CertificateGenerator> extensions)
        {
            X509V3CertificateGenerator g = new X509V3CertificateGenerator();
            g.SetSerialNumber(new BigInteger(63, random).Add(BigInteger.One));
            g.SetSubjectDN(subject);
            g.SetIssuerDN(issuer);
            g.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            g.SetNotAfter(DateTime.UtcNow.AddYears(years));
            g.SetPublicKey(publicKey);
            if (isCa)
            {
                g.AddExtension(X509Extensions.BasicConstraints, true, new BasicConstraints(true));
                g.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.KeyCertSign | KeyUsage.CrlSign));
            }
            if (caIssuersUrl != null)
            {
                g.AddExtension(X509Extensions.AuthorityInfoAccess, false, new AuthorityInformationAccess(new[]
                {
                    new AccessDescription(AccessDescription.IdADOcsp, new GeneralName(GeneralName.UniformResourceIdentifier, OcspUrl)),
                    new AccessDescription(AccessDescription.IdADCAIssuers, new GeneralName(GeneralName.UniformResourceIdentifier, caIssuersUrl))
                }));
            }
            if (crlUrl != null)
            {
                g.AddExtension(X509Extensions.CrlDistributionPoints, false, new CrlDistPoint(new[]
                {
                    new DistributionPoint(new DistributionPointName(new GeneralNames(new GeneralName(GeneralName.UniformResourceIdentifier, crlUrl))), null, null)
                }));
            }
            if (extensions != null) extensions(g);
            return g.Generate(new Asn1SignatureFactory("SHA256WITHRSA", signingKey, random));
        }

        private static AsymmetricCipherKeyPair NewKeyPair()
        {
            RsaKeyPairGenerator g = new RsaKeyPairGenerator();
            g.Init(new KeyGenerationParameters(random, 2048));
            return g.GenerateKeyPair();
        }

        /// <summary>Puts a certificate on the revocation list of its issuer.</summary>
        public void Revoke(X509Certificate cert, DateTime revocationTime)
        {
            lock (revoked)
            {
                revoked[Key(cert.IssuerDN, cert.SerialNumber)] = revocationTime.ToUniversalTime();
                SaveRevoked();
            }
        }

        /// <summary>Revocation time of a certificate of this CA, or null when it is not revoked.</summary>
        public DateTime? RevocationTime(X509Name issuer, BigInteger serial)
        {
            lock (revoked)
            {
                DateTime t;
                return revoked.TryGetValue(Key(issuer, serial), out t) ? t : (DateTime?)null;
            }
        }

        private static string Key(X509Name issuer, BigInteger serial)
        {
            return issuer.ToString() + "#" + serial.ToString(16);
        }

        /// <summary>The current CRL of the root ("root") or the sub-root ("subroot"), DER, valid for a day.</summary>
        public byte[] Crl(string which)
        {
            IssuedCertificate ca = which == "root" ? Root : which == "subroot" ? SubRoot : null;
            if (ca == null) return null;
            X509V2CrlGenerator g = new X509V2CrlGenerator();
            DateTime now = DateTime.UtcNow;
            g.SetIssuerDN(ca.Certificate.SubjectDN);
            g.SetThisUpdate(now);
            g.SetNextUpdate(now.AddDays(1));
            string prefix = ca.Certificate.SubjectDN.ToString() + "#";
            lock (revoked)
            {
                // Every CRL entry gets the fixed reason keyCompromise, because Revoke takes no
                // reason. A real CA's list carries the reason recorded when each certificate was
                // revoked.
                foreach (KeyValuePair<string, DateTime> r in revoked)
                {
                    if (r.Key.StartsWith(prefix))
                        g.AddCrlEntry(new BigInteger(r.Key.Substring(prefix.Length), 16), r.Value, CrlReason.KeyCompromise);
                }
            }
            g.AddExtension(X509Extensions.CrlNumber, false, new CrlNumber(BigInteger.ValueOf(now.Ticks / TimeSpan.TicksPerSecond)));
            g.AddExtension(X509Extensions.AuthorityKeyIdentifier, false, new AuthorityKeyIdentifierStructure(ca.Certificate));
            return g.Generate(new Asn1SignatureFactory("SHA256WITHRSA", ca.PrivateKey, random)).GetEncoded();
        }

        private static readonly string[] aliases = { "root", "subroot", "tsa", "ocsp-root", "ocsp-subroot" };

        private IssuedCertificate[] All()
        {
            return new[] { Root, SubRoot, Tsa, RootOcspResponder, SubRootOcspResponder };
        }

        private void Save()
        {
            if (folder == null) return;
            Directory.CreateDirectory(folder);
            Pkcs12Store store = new Pkcs12StoreBuilder().Build();
            IssuedCertificate[] all = All();
            for (int i = 0; i < all.Length; i++)
                store.SetKeyEntry(aliases[i], new AsymmetricKeyEntry(all[i].PrivateKey), new[] { new X509CertificateEntry(all[i].Certificate) });
            using (FileStream fs = File.Create(Path.Combine(folder, "ca.p12")))
                store.Save(fs, "test".ToCharArray(), random);
            File.WriteAllBytes(Path.Combine(folder, "root.cer"), Root.Certificate.GetEncoded());
            File.WriteAllBytes(Path.Combine(folder, "subroot.cer"), SubRoot.Certificate.GetEncoded());
        }

        private void Load()
        {
            Pkcs12Store store = new Pkcs12StoreBuilder().Build();
            using (FileStream fs = File.OpenRead(Path.Combine(folder, "ca.p12")))
                store.Load(fs, "test".ToCharArray());
            IssuedCertificate[] all = new IssuedCertificate[aliases.Length];
            for (int i = 0; i < aliases.Length; i++)
                all[i] = new IssuedCertificate(store.GetCertificate(aliases[i]).Certificate, store.GetKey(aliases[i]).Key);
            Root = all[0]; SubRoot = all[1]; Tsa = all[2]; RootOcspResponder = all[3]; SubRootOcspResponder = all[4];
            string revokedFile = Path.Combine(folder, "revoked.txt");
            if (File.Exists(revokedFile))
            {
                foreach (string line in File.ReadAllLines(revokedFile))
                {
                    int sep = line.LastIndexOf('|');
                    if (sep > 0)
                        revoked[line.Substring(0, sep)] = new DateTime(long.Parse(line.Substring(sep + 1)), DateTimeKind.Utc);
                }
            }
        }

        private void SaveRevoked()
        {
            if (folder == null) return;
            List<string> lines = new List<string>();
            foreach (KeyValuePair<string, DateTime> r in revoked)
                lines.Add(r.Key + "|" + r.Value.Ticks);
            File.WriteAllLines(Path.Combine(folder, "revoked.txt"), lines);
        }
    }
}
