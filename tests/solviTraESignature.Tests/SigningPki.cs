using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using ImzaDogrulamaKutuphanesi;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.X509.Qualified;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using SmartCard;
using TrustServices;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace solviTra.ESignature.Tests
{
    /// <summary>
    /// Test PKI of the trust-services stand-in (started once on a free 127.0.0.1 port), a trusted-roots
    /// folder with its root and sub-root, a certval policy naming that folder, and virtual cards.
    /// </summary>
    internal static class SigningPki
    {
        internal const string Pin = "1234";
        private static TrustServer server;
        private static string roots;
        private static IssuedCertificate qualified;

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

        internal static string RootsFolder
        {
            get
            {
                if (roots == null)
                {
                    roots = NewFolder("kokler");
                    File.WriteAllBytes(Path.Combine(roots, "root.cer"), CA.Root.Certificate.GetEncoded());
                    File.WriteAllBytes(Path.Combine(roots, "subroot.cer"), CA.SubRoot.Certificate.GetEncoded());
                }
                return roots;
            }
        }

        internal static string PolicyXml
        {
            get
            {
                return "<policy><find><trustedcertificate class=\"tr.gov.tubitak.uekae.esya.api.certificate.validation.find.certificate.trusted.TrustedCertificateFinderFromFileSystem\">"
                    + "<param name=\"dizin\" value=\"" + RootsFolder + "\"/></trustedcertificate></find></policy>";
            }
        }

        /// <summary>A qualified e-signature certificate (QCStatements, QC compliance).</summary>
        internal static IssuedCertificate Qualified
        {
            get
            {
                if (qualified == null)
                    qualified = CA.IssueCertificate("CN=Ayse Yilmaz, SERIALNUMBER=12345678901, C=TR, L=Ankara", g =>
                        g.AddExtension(X509Extensions.QCStatements, false, new DerSequence(new QCStatement(EtsiQCObjectIdentifiers.IdEtsiQcsQcCompliance))));
                return qualified;
            }
        }

        internal static string NewFolder(string name)
        {
            string dir = Path.Combine(Path.GetTempPath(), "esign-" + name + "-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>Makes the card folder hold one virtual card per certificate (PKCS#12, PIN 1234, certificates readable without the PIN).</summary>
        internal static void InsertCards(params IssuedCertificate[] cards)
        {
            CardTerminals.CardFolder = NewFolder("kartlar");
            for (int i = 0; i < cards.Length; i++)
            {
                Pkcs12Store store = new Pkcs12StoreBuilder().SetCertAlgorithm(null).SetUseDerEncoding(true).Build();
                store.SetKeyEntry("imza", new AsymmetricKeyEntry(cards[i].PrivateKey), new[] { new X509CertificateEntry(cards[i].Certificate) });
                using (FileStream fs = File.Create(Path.Combine(CardTerminals.CardFolder, "kart" + i + ".p12")))
                    store.Save(fs, Pin.ToCharArray(), new SecureRandom());
            }
            // The reader is chosen anew, as the form does when a device is selected.
            SmartCardManager.getInstance(0, true);
        }

        /// <summary>
        /// A TELRATECSigner behind the licence check: the object is made without running its constructor
        /// (whose licence step the stand-in always refuses) and given the state the constructor sets, with the
        /// policy text given (default PolicyXml).
        /// </summary>
        internal static TELRATECSigner SignerBehindLicence(string policy = null)
        {
            string dir = NewFolder("license");
            SetStatic("DIRECTORY", dir);
            SetStatic("gPolicy", policy ?? PolicyXml);
            SetStatic("POLICY", null);
            SetStatic("LICENCE_FILE", Path.Combine(dir, "license_xml"));
            SetStatic("PASSWORD_FILE", Path.Combine(dir, "password_txt"));
            SetStatic("CONFIG_FILE_ADDRESS", Path.Combine(dir, "log4j_xml"));
            SetStatic("gInvalidAlgorithmNames", new List<string> { "SHA1", "MD5" });
            tr.gov.tubitak.uekae.esya.api.common.bundle.I18nSettings.setLocale(new CultureInfo("tr-TR"));
            TELRATECSigner.SetPolicy(false, RootsFolder);
            return (TELRATECSigner)FormatterServices.GetUninitializedObject(typeof(TELRATECSigner));
        }

        private static void SetStatic(string field, object value)
        {
            typeof(TELRATECSigner).GetField(field, BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, value);
        }

        internal static void TrustRootsIn004()
        {
            DogrulamaNesnesi.yuklenmisKokleriTemizle();
            DogrulamaNesnesi.kokAltKokSertifikaYukle(CA.Root.Certificate);
            DogrulamaNesnesi.kokAltKokSertifikaYukle(CA.SubRoot.Certificate);
        }
    }
}
