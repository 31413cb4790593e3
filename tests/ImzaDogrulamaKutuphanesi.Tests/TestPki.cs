/*
 * Builds the test PKI shared by both test classes: a lazily started TrustServer whose CA issues
 * certificates, plus helpers that write folders of trusted roots, make SHA-256 CMS signatures with
 * signed attributes, add counter-signatures and issue separate certificates. The server is created
 * on the first access to Server, directly or through CA, and is never stopped, so certificates and
 * revocations accumulate on one CA for the whole run. The assembly attribute turns off parallel
 * test execution, so tests that reset static roots or revoke certificates run one at a time.
 */
using System;
using System.Collections;
using System.IO;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Ess;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;
using TrustServices;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ImzaDogrulamaKutuphanesi.Tests
{
    /// <summary>
    /// The test PKI (RSA root, sub-root, signers) of the trust-services stand-in, started once on a
    /// free 127.0.0.1 port, with a folder holding the root and sub-root as trusted roots.
    /// </summary>
    internal static class TestPki
    {
        /// <summary>
        /// Created on the first read of Server and kept for the rest of the test run.
        /// </summary>
        private static TrustServer server;

        internal static TrustServer Server
        {
            get
            {
                if (server == null)
                {
                    server = new TrustServer(0);
                    server.Start();
                }
                return server;
            }
        }

        internal static TestCA CA { get { return Server.CA; } }

        /// <summary>A TSA address on a 127.0.0.1 port where nothing listens.</summary>
        internal static string KapaliAdres
        {
            get
            {
                // Binding to port 0 lets the operating system choose a free loopback port. Reading
                // the port and stopping the listener leaves an address where nothing accepts
                // connections.
                System.Net.Sockets.TcpListener l = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
                l.Start();
                int port = ((System.Net.IPEndPoint)l.LocalEndpoint).Port;
                l.Stop();
                return "http://127.0.0.1:" + port + "/tsa";
            }
        }

        /// <summary>A folder with the DER files of the given certificates (default: root and sub-root).</summary>
        internal static string RootsFolder(params X509Certificate[] certs)
        {
            // Each call makes a new, uniquely named folder. The certificates are written as DER
            // files named 0.cer, 1.cer and so on, in argument order.
            if (certs.Length == 0) certs = new[] { CA.Root.Certificate, CA.SubRoot.Certificate };
            string dir = Path.Combine(Path.GetTempPath(), "imza-kokler-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            for (int i = 0; i < certs.Length; i++)
                File.WriteAllBytes(Path.Combine(dir, i + ".cer"), certs[i].GetEncoded());
            return dir;
        }

        /// <summary>CMS SignedData (SHA-256 with RSA) by the signer, attached or detached, carrying the given certificates.</summary>
        internal static byte[] Sign(IssuedCertificate signer, byte[] data, bool attached, params X509Certificate[] certs)
        {
            // The signer's certificate and any extra certificates are embedded. attached decides
            // whether the content is carried inside the signature.
            CmsSignedDataGenerator g = Generator(signer, certs);
            return g.Generate(new CmsProcessableByteArray(data), attached).GetEncoded();
        }

        /// <summary>ESS signing-certificate v2 (which the library requires) and signing time.</summary>
        internal static Org.BouncyCastle.Asn1.Cms.AttributeTable SignedAttributes(IssuedCertificate signer)
        {
            X509Certificate c = signer.Certificate;
            // The certificate ID holds the SHA-256 hash of the encoded certificate, which matches
            // the SHA-256 default of the two-argument EssCertIDv2, together with the issuer name
            // and serial number.
            EssCertIDv2 id = new EssCertIDv2(DigestUtilities.CalculateDigest("SHA256", c.GetEncoded()),
                new IssuerSerial(new GeneralNames(new GeneralName(c.IssuerDN)), new DerInteger(c.SerialNumber)));
            Asn1EncodableVector v = new Asn1EncodableVector();
            v.Add(new Org.BouncyCastle.Asn1.Cms.Attribute(PkcsObjectIdentifiersSigningCertificateV2, new DerSet(new SigningCertificateV2(new[] { id }))));
            // The signing time is the current UTC time.
            v.Add(new Org.BouncyCastle.Asn1.Cms.Attribute(Org.BouncyCastle.Asn1.Cms.CmsAttributes.SigningTime, new DerSet(new Org.BouncyCastle.Asn1.Cms.Time(DateTime.UtcNow))));
            return new Org.BouncyCastle.Asn1.Cms.AttributeTable(v);
        }

        /// <summary>
        /// Attribute type under which SignedAttributes stores the SigningCertificateV2 value.
        /// </summary>
        private static readonly DerObjectIdentifier PkcsObjectIdentifiersSigningCertificateV2 = new DerObjectIdentifier("1.2.840.113549.1.9.16.2.47");

        /// <summary>The signature with a counter-signature by counterSigner on its first signer.</summary>
        internal static byte[] CounterSign(byte[] signature, IssuedCertificate counterSigner)
        {
            CmsSignedData sd = new CmsSignedData(signature);
            SignerInformation first = null;
            // Takes only the first signer. A signature with several signers gets the
            // counter-signature on whichever one comes first.
            foreach (SignerInformation si in sd.GetSignerInfos().GetSigners()) { first = si; break; }
            // The counter-signer signs the first signer's signature value, using the same SHA-256
            // setup and signed attributes as Sign.
            SignerInformationStore counter = Generator(counterSigner).GenerateCounterSigners(first);
            // Adds the new counter-signature to those the signer already has, so repeated calls
            // keep all of them.
            SignerInformation withCounter = SignerInformation.AddCounterSigners(first, counter);
            CmsSignedData replaced = CmsSignedData.ReplaceSigners(sd, new SignerInformationStore(withCounter));
            // The certificate set is rebuilt from every original certificate plus the
            // counter-signer's, so a verifier can find the new signer's certificate inside the
            // signature.
            IX509Store certs = X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(
                new ArrayList(sd.GetCertificates("Collection").GetMatches(null)) { counterSigner.Certificate }));
            return CmsSignedData.ReplaceCertificatesAndCrls(replaced, certs, null, null).GetEncoded();
        }

        /// <summary>A certificate for keys ("RSA" or "EC") issued by issuer, or self-signed when issuer is null,
        /// with a CRL distribution point when crlUrl is given.</summary>
        internal static IssuedCertificate Sertifika(string subjectDn, string algoritma, IssuedCertificate issuer, string crlUrl)
        {
            IAsymmetricCipherKeyPairGenerator kg = GeneratorUtilities.GetKeyPairGenerator(algoritma);
            // RSA keys get 2048 bits; any other algorithm name, such as "EC", gets 256.
            kg.Init(new KeyGenerationParameters(new SecureRandom(), algoritma == "RSA" ? 2048 : 256));
            AsymmetricCipherKeyPair keys = kg.GenerateKeyPair();
            X509V3CertificateGenerator g = new X509V3CertificateGenerator();
            // A random 63-bit value plus one, so the serial number is always positive, between 1
            // and 2^63.
            g.SetSerialNumber(new BigInteger(63, new SecureRandom()).Add(BigInteger.One));
            g.SetSubjectDN(new X509Name(subjectDn));
            // With no issuer, the issuer name equals the subject, which makes the certificate
            // self-signed.
            g.SetIssuerDN(issuer == null ? new X509Name(subjectDn) : issuer.Certificate.SubjectDN);
            g.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            g.SetNotAfter(DateTime.UtcNow.AddYears(1));
            g.SetPublicKey(keys.Public);
            if (crlUrl != null)
                g.AddExtension(X509Extensions.CrlDistributionPoints, false, new CrlDistPoint(new[] { new DistributionPoint(
                    new DistributionPointName(new GeneralNames(new GeneralName(GeneralName.UniformResourceIdentifier, crlUrl))), null, null) }));
            // Always SHA256WITHRSA, with the issuer's key or the new key when self-signed. An EC
            // certificate therefore needs an RSA issuer, as the sub-root used in the tests is.
            X509Certificate c = g.Generate(new Asn1SignatureFactory("SHA256WITHRSA", issuer == null ? keys.Private : issuer.PrivateKey));
            return new IssuedCertificate(c, keys.Private);
        }

        /// <summary>
        /// Returns the generator rather than a signature, so a caller can add more signers before
        /// calling Generate. The signer's certificate is always embedded, followed by any extra
        /// certificates.
        /// </summary>
        internal static CmsSignedDataGenerator Generator(IssuedCertificate signer, params X509Certificate[] certs)
        {
            CmsSignedDataGenerator g = new CmsSignedDataGenerator();
            g.AddSigner(signer.PrivateKey, signer.Certificate, CmsSignedGenerator.DigestSha256, SignedAttributes(signer), null);
            ArrayList all = new ArrayList { signer.Certificate };
            all.AddRange(certs);
            g.AddCertificates(X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(all)));
            return g;
        }
    }
}
