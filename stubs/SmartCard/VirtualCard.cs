// Stand-in for the smart-card readers and the e-signature cards in them (PC/SC reader list, PKCS#11 token
// session). Each virtual card is a PKCS#12 file in the folder named by the appSettings key "SmartCardFolder"
// (default: the SmartCards folder beside the program); its reader is named after the file, its PIN is the
// file's password. Certificates are read without the PIN from the file's unencrypted certificate bags; the key
// needs the PIN. Errors carry the card's texts: "Hatalı PIN." for a wrong PIN, "CKR_DEVICE_REMOVED" when the
// file is gone.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;

namespace SmartCard
{
    public static class CardTerminals
    {
        private static string mFolder;

        public static string CardFolder
        {
            get
            {
                if (mFolder != null)
                    return mFolder;
                string configured = ConfigurationManager.AppSettings["SmartCardFolder"];
                return string.IsNullOrEmpty(configured) ? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmartCards") : configured;
            }
            set { mFolder = value; }
        }

        /// <summary>One reader name per card file (*.p12, *.pfx), in name order.</summary>
        public static string[] GetTerminals()
        {
            if (!Directory.Exists(CardFolder))
                return new string[0];
            return Directory.GetFiles(CardFolder)
                .Where(f => f.EndsWith(".p12", StringComparison.OrdinalIgnoreCase) || f.EndsWith(".pfx", StringComparison.OrdinalIgnoreCase))
                .Select(Path.GetFileName).OrderBy(f => f, StringComparer.Ordinal).ToArray();
        }

        public static CardSession Open(string aTerminal)
        {
            return new CardSession(Path.Combine(CardFolder, aTerminal));
        }
    }

    public class CardSession
    {
        private readonly string mFile;
        private AsymmetricKeyParameter mKey;

        internal CardSession(string aFile)
        {
            mFile = aFile;
        }

        /// <summary>The DER certificates on the card; no PIN needed.</summary>
        public List<byte[]> GetCertificates()
        {
            Pfx pfx = Pfx.GetInstance(Asn1Object.FromByteArray(readCard()));
            AuthenticatedSafe safe = AuthenticatedSafe.GetInstance(Asn1Object.FromByteArray(Asn1OctetString.GetInstance(pfx.AuthSafe.Content).GetOctets()));
            List<byte[]> certificates = new List<byte[]>();
            foreach (ContentInfo ci in safe.GetContentInfo())
            {
                if (!ci.ContentType.Equals(PkcsObjectIdentifiers.Data))
                    continue;
                foreach (Asn1Encodable bag in Asn1Sequence.GetInstance(Asn1Object.FromByteArray(Asn1OctetString.GetInstance(ci.Content).GetOctets())))
                {
                    SafeBag safeBag = SafeBag.GetInstance(bag);
                    if (safeBag.BagID.Equals(PkcsObjectIdentifiers.CertBag))
                        certificates.Add(Asn1OctetString.GetInstance(CertBag.GetInstance(safeBag.BagValue).CertValue).GetOctets());
                }
            }
            return certificates;
        }

        public void Login(string aPin)
        {
            Pkcs12Store store;
            try
            {
                store = new Pkcs12Store(new MemoryStream(readCard()), (aPin ?? "").ToCharArray());
            }
            catch (IOException)
            {
                throw new Exception("Hatalı PIN.");
            }
            string alias = store.Aliases.Cast<string>().FirstOrDefault(store.IsKeyEntry);
            if (alias == null)
                throw new Exception("CKR_KEY_HANDLE_INVALID");
            mKey = store.GetKey(alias).Key;
        }

        /// <summary>SHA256withRSA signature of aData with the card's key; needs Login first.</summary>
        public byte[] Sign(byte[] aData)
        {
            readCard();
            if (mKey == null)
                throw new Exception("CKR_USER_NOT_LOGGED_IN");
            ISigner signer = SignerUtilities.GetSigner("SHA256withRSA");
            signer.Init(true, mKey);
            signer.BlockUpdate(aData, 0, aData.Length);
            return signer.GenerateSignature();
        }

        public void Logout()
        {
            mKey = null;
        }

        private byte[] readCard()
        {
            if (!File.Exists(mFile))
                throw new Exception("CKR_DEVICE_REMOVED");
            return File.ReadAllBytes(mFile);
        }
    }
}
