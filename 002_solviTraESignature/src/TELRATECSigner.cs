/*
 * Creates CMS BES signatures with a smart card through the ESYA library and upgrades existing
 * signatures to ESXLong by adding timestamps. The constructor stores the base path and policy text
 * in static fields and calls init, which sets the locale, loads the licence and clears the
 * read-only flag on the certificate store file. SignBes puts OwnPolicy into its signing
 * parameters, so SetPolicy must run before signing. The timestamp path uses getPolicy instead,
 * which parses gPolicy once and caches it. Timestamp requests go either to a separate verification
 * library or to the ESYA convert path, chosen by host name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using tr.gov.tubitak.uekae.esya.api.cmssignature.signature;
using tr.gov.tubitak.uekae.esya.api.certificate.validation.policy;
using tr.gov.tubitak.uekae.esya.api.common.crypto;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.cmssignature.attribute;
using System.Runtime.CompilerServices;
using tr.gov.tubitak.uekae.esya.api.xmlsignature;
using System.Globalization;

namespace solviTra.ESignature
{
    /// <summary>
    /// TELRATEC Java Imza Kütüphanesi mantığı C#'a çevirilmiştir
    /// </summary>
    public class TELRATECSigner
    {
        /// <summary>
        /// Cache filled by getPolicy on its first call. Once set it is never cleared, so every
        /// later timestamp upgrade reuses it.
        /// </summary>
        private static ValidationPolicy POLICY;

        /// <summary>
        /// Dosyaların olduğu ana dizin yolu
        /// </summary>
        private static string DIRECTORY;

        /// <summary>
        /// Lisans dosyalarının tam yolu
        /// </summary>
        private static string LICENCE_FILE;

        /// <summary>
        /// Şifre dosyasının tam yolu
        /// </summary>
        private static string PASSWORD_FILE;

        /// <summary>
        /// Log Ayar dosyası için tam yol
        /// </summary>
        private static string CONFIG_FILE_ADDRESS;

        /// <summary>
        /// Geçersiz algoritma olarak kabul edilecek imza algoritmaları
        /// </summary>
        private static List<string> gInvalidAlgorithmNames;

        /// <summary>
        /// Webservis yerine gömülü politika kullanılacaksa xml bozuk halini saklamak için
        /// </summary>
        private static string gPolicy;

        /// <summary>
        /// TUBİTAK ESYA Kütüphanesi'nin imza atarken ve atılmış bir imzaya mevzuata uygun EsxLong formatına getirmek istediğinde kullanacağı Sertifika Bulma Politikasıdır.
        /// Kütüphanenin gerekli parametreleri alması için bu sınıfın "Set___" metotları kullanılmalıdır.
        /// </summary>
        public static ValidationPolicy OwnPolicy;

        /// <summary>
        /// init runs before the invalid-algorithm list is rebuilt. If init throws, for example
        /// because no licence can be loaded, the constructor fails and the list keeps whatever an
        /// earlier instance stored.
        /// </summary>
        public TELRATECSigner(string pBasePath, string pInvalidAlgorithms, string pPolicy, CultureInfo pCulture)
        {
            // These fields are static, so creating a TELRATECSigner changes the directory, policy text
            // and invalid-algorithm list for every instance.
            DIRECTORY = pBasePath;
            gPolicy = pPolicy;
            init(pCulture);


            gInvalidAlgorithmNames = new List<string>();
            if (!string.IsNullOrEmpty(pInvalidAlgorithms) && !string.IsNullOrWhiteSpace(pInvalidAlgorithms))
            {
                // Commas and semicolons both separate names, and Split keeps empty entries. For
                // example, "sha1; md5,," becomes "sha1", " md5", "" and "", which are stored as
                // "SHA1", "MD5", "" and "".
                string[] algorithmNames = pInvalidAlgorithms.Split(",;".ToCharArray());
                for (int i = 0; i < algorithmNames.Length; i++)
                {
                    gInvalidAlgorithmNames.Add(algorithmNames[i].Trim().ToUpper());
                }
            }
        }

        /// <summary>
        /// Argümanlardan alınan atributeleri koullanarak TELRATECSigner class içerisindeki değerleri hazırlar
        /// </summary>
        private static void init(CultureInfo pCulture)
        {
            // Only the timestamp path reads this path, and it configures log4net from it only when
            // the file exists.
            CONFIG_FILE_ADDRESS = Path.Combine(DIRECTORY, "log4j_xml");

            tr.gov.tubitak.uekae.esya.api.common.bundle.I18nSettings.setLocale(pCulture);

            // With no licence bytes in TELRATECUtilities and no license_xml under DIRECTORY, the
            // FileStream exception propagates out of the constructor.
            setLicence(DIRECTORY);



            tr.gov.tubitak.uekae.esya.api.common.bundle.I18nSettings.setLocale(pCulture);
            tr.gov.tubitak.uekae.esya.api.infra.certstore.CertStore store = new tr.gov.tubitak.uekae.esya.api.infra.certstore.CertStore();
            // The store file name comes from the ESYA CertStore object.
            string storeFile = store.getStoreName();
            if (File.Exists(storeFile))
            {
                // If the store file exists and is read-only, the flag is cleared. Any exception
                // while doing so is swallowed, so construction still completes.
                try
                {
                    FileInfo fi = new FileInfo(storeFile);
                    if (fi.IsReadOnly)
                        fi.IsReadOnly = false;
                }
                catch (Exception) { }
            }
        }


        public byte[] Sign(byte[] value, string pPassword, int pindex, string fName, ref string perr_msg)
        {
            // Pure pass-through. The caller gets SignBes's byte array, or null with perr_msg set
            // on failure.
            return SignBes(value, pPassword, pindex, fName, ref perr_msg);
        }

        /// <summary>
        /// Opens the card at pindex, reads the signature certificate and logs in with the PIN,
        /// returning both objects through the ref parameters. On failure they keep whatever was
        /// assigned before the exception. For a wrong PIN, cert is already set while signer is
        /// still null.
        /// </summary>
        public bool SignerControl(string pPassword, int pindex, ref ECertificate cert, ref BaseSigner signer, ref string perr_msg)
        {
            try
            {
                signer = null;
                bool LAST_CERT = true;
                cert = null;
                // Passes false as the second argument. Only the retry in SignBes passes true.
                SmartCardManager manager = SmartCardManager.getInstance(pindex, false);
                cert = manager.getSignatureCertificate(LAST_CERT, !LAST_CERT);
                signer = manager.getSigner(pPassword, cert);


                return true;
            }
            catch (Exception ex)
            {
                TELRATECUtilities.Log("Certificate error. ex: " + ex.ToString());
                // The branches match the exception message text exactly. Any other wording falls
                // through to the raw message.
                if (ex.Message == "CKR_DEVICE_REMOVED")
                {
                    perr_msg = "E-imza token bağlantısını kontrol ediniz ve tekrar deneyiniz";
                    TELRATECUtilities.Log("SignBes : E-imza token bağlantısında hata");
                }
                else if (ex.Message == "Hatalı PIN.")
                {
                    perr_msg = "Hatalı PIN girdiniz.Lütfen geçerli bir PIN giriniz ve tekrar deneyiniz!";
                    TELRATECUtilities.Log("SignBes : Hatalı PIN.");
                }
                else
                {
                    perr_msg = ex.Message;
                    TELRATECUtilities.Log(ex.Message);
                }

                return false;
            }
        }

        /// <summary>
        /// pindex : 0 birinci token, 1 olduğu takdirde ikinci token okunur
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public byte[] SignBes(byte[] value, string pPassword, int pindex, string fName, ref string perr_msg)
        {

            /* -------------- PKCS#7/CMS imza islemleri ------------- */
            BaseSignedData bsd = null;
            ISignable signableContent = new tr.gov.tubitak.uekae.esya.api.cmssignature.SignableByteArray(value);
            TELRATECUtilities.Log("TELRATECUtilities.SIGN_TYPE_DETACHED : " + TELRATECUtilities.SIGN_TYPE_DETACHED);
            // TELRATECUtilities.GetSignMode decides the mode from fName. Only an exact match with
            // SIGN_TYPE_DETACHED selects the detached branch.
            bool isDetached = TELRATECUtilities.GetSignMode(fName).Equals(TELRATECUtilities.SIGN_TYPE_DETACHED);
            TELRATECUtilities.Log("signmodebool : " + isDetached.ToString());
            if (isDetached)
            {
                // In both modes the input is first parsed as existing signed data, so a signature
                // file can be counter-signed. Only when parsing throws is a new container built
                // around the raw bytes.
                try
                {
                    bsd = new BaseSignedData(value);
                }
                catch
                {
                    bsd = new BaseSignedData();
                    // In detached mode the bytes are wrapped in Signable_Ozet and added with false
                    // as the second argument. In attached mode they are added as a plain byte
                    // array.
                    signableContent = new Signable_Ozet(value);
                    bsd.addContent(signableContent, false);
                }
            }
            else
            {
                try
                {
                    bsd = new BaseSignedData(value);
                }
                catch
                {
                    bsd = new BaseSignedData();
                    signableContent = new tr.gov.tubitak.uekae.esya.api.cmssignature.SignableByteArray(value);
                    bsd.addContent(signableContent);
                }
            }

            // Both the first attempt and the retry share these parameters. OwnPolicy is whatever
            // the last SetPolicy call stored, and stays null until one is made.
            Dictionary<String, Object> parameters = new Dictionary<String, Object>();
            parameters[EParameters.P_VALIDATE_CERTIFICATE_BEFORE_SIGNING] = true;
            parameters[EParameters.P_CERT_VALIDATION_POLICY] = OwnPolicy;

            bool LAST_CERT = true;
            ECertificate signerCert = null;
            BaseSigner baseSigner = null;
            try
            {
                SmartCardManager manager = SmartCardManager.getInstance(pindex, false);
                signerCert = manager.getSignatureCertificate(LAST_CERT, !LAST_CERT);
                baseSigner = manager.getSigner(pPassword, signerCert);

                List<Signer> sigList = bsd.getSignerList();
                List<IAttribute> signedAttributes = new List<IAttribute>();
                // The signing time is taken in UTC at the moment the attribute list is built. The
                // retry builds a new list with a fresh time.
                signedAttributes.Add(new SigningTimeAttr(DateTime.UtcNow));
                if (sigList != null && sigList.Count() > 0)
                {
                    // Walks from the last top-level signer down through the last counter-signer at
                    // each level. For example, with signers [A, B], where B has counter-signers
                    // [C, D] and D has [E], the new counter-signature goes on E.
                    Signer latestSigner = sigList[sigList.Count - 1];
                    while (latestSigner.getCounterSigners().Count > 0)
                        latestSigner = latestSigner.getCounterSigners()[latestSigner.getCounterSigners().Count - 1];

                    latestSigner.addCounterSigner(ESignatureType.TYPE_BES, signerCert, baseSigner, signedAttributes, parameters);
                    return bsd.getEncoded();
                }
                try
                {
                    // Reached only when the parsed or new container has no signers. A new
                    // top-level BES signer is added, the card session is logged out, and the whole
                    // container is re-encoded.
                    bsd.addSigner(ESignatureType.TYPE_BES, signerCert, baseSigner, signedAttributes, parameters);
                    manager.logout();
                    return bsd.getEncoded();
                }
                catch (tr.gov.tubitak.uekae.esya.api.cmssignature.validation.CertificateValidationException certEx)
                {
                    perr_msg = certEx.getCertStatusInfo().getDetailedMessage() + " " + certEx.ToString();
                    TELRATECUtilities.Log(certEx.getCertStatusInfo().getDetailedMessage() + " " + certEx.ToString());
                    return null;
                }
            }
            catch (Exception ex)
            {
                // Any failure in the first attempt but a wrong PIN, including a certificate
                // validation failure thrown by addCounterSigner, is retried once. The retry passes
                // true to getInstance and, like the first attempt, counter-signs when bsd already
                // had signers.
                try
                {
                    // The card counts every wrong PIN, so the same PIN is not sent again.
                    if (ex.Message == "Hatalı PIN.")
                        throw;
                    // The retry reopens the card with true as the second argument, reads the
                    // certificate again and logs in again with the same PIN.
                    SmartCardManager manager = SmartCardManager.getInstance(pindex, true);
                    signerCert = manager.getSignatureCertificate(LAST_CERT, !LAST_CERT);
                    baseSigner = manager.getSigner(pPassword, signerCert);
                    List<IAttribute> signedAttributes = new List<IAttribute>();
                    signedAttributes.Add(new SigningTimeAttr(DateTime.UtcNow));
                    List<Signer> sigList = bsd.getSignerList();
                    // Uses the same deepest-last-signer walk as the first attempt, so the
                    // signature target is the same on both attempts.
                    if (sigList != null && sigList.Count() > 0)
                    {
                        Signer latestSigner = sigList[sigList.Count - 1];
                        while (latestSigner.getCounterSigners().Count > 0)
                            latestSigner = latestSigner.getCounterSigners()[latestSigner.getCounterSigners().Count - 1];
                        latestSigner.addCounterSigner(ESignatureType.TYPE_BES, signerCert, baseSigner, signedAttributes, parameters);
                    }
                    else
                        bsd.addSigner(ESignatureType.TYPE_BES, signerCert, baseSigner, signedAttributes, parameters);
                    manager.logout();
                    return bsd.getEncoded();
                }
                catch (Exception e)
                {
                    // The message is chosen from the first attempt's exception ex, but the final
                    // fallback reports the retry's exception e. For example, if the first attempt
                    // failed on a removed device, the device message is shown whatever the retry
                    // failed on.
                    if (ex.Message == "CKR_DEVICE_REMOVED")
                    {
                        perr_msg = "E-imza token bağlantısını kontrol ediniz ve tekrar deneyiniz";
                        TELRATECUtilities.Log("SignBes : E-imza token bağlantısında hata");
                    }
                    else if (ex.Message == "Hatalı PIN.")
                    {
                        perr_msg = "Hatalı PIN girdiniz.Lütfen geçerli bir PIN giriniz ve tekrar deneyiniz!";
                        TELRATECUtilities.Log("SignBes : Hatalı PIN.");
                    }
                    else
                    {
                        perr_msg = e.Message;
                        TELRATECUtilities.Log(e.Message);
                    }

                    return null;
                }
            }
        }

        /// <summary>
        /// With true, the policy XML is read from the file at PolicyPath, and FileMode.Open throws
        /// if it is missing. With false, an empty policy is built whose only finder loads trusted
        /// certificates from the PolicyPath directory.
        /// </summary>
        public static void SetPolicy(bool GetPolicyFromXml, string PolicyPath)
        {

            if (GetPolicyFromXml)
            {
                using (FileStream policyStream = new FileStream(PolicyPath, FileMode.Open))
                    OwnPolicy = PolicyReader.readValidationPolicy(policyStream);
            }
            else
            {
                OwnPolicy = new ValidationPolicy();

                Dictionary<String, Object> parameters = new Dictionary<String, Object>();
                // The "dizin" key carries the directory to the trusted-certificate finder named
                // below.
                parameters.Add("dizin", PolicyPath);

                //Trusted
                OwnPolicy.bulmaPolitikasiAl().addTrustedCertificateFinder(
                    "tr.gov.tubitak.uekae.esya.api.certificate.validation.find.certificate.trusted.TrustedCertificateFinderFromFileSystem", parameters);
            }
        }

        /// <summary>
        /// Politika PolicyBytes baytlarından okunur ve PolicyPath klasöründeki güvenilir sertifikalar eklenir.
        /// </summary>
        public static void SetPolicy(bool GetPolicyFromXml, string PolicyPath, byte[] PolicyBytes)
        {
            // GetPolicyFromXml is not read by this overload. The policy always comes from
            // PolicyBytes, and a null array makes the MemoryStream constructor throw.
            OwnPolicy = PolicyReader.readValidationPolicy(new MemoryStream(PolicyBytes));

            Dictionary<String, Object> parameters = new Dictionary<String, Object>();
            parameters.Add("dizin", PolicyPath);
            OwnPolicy.bulmaPolitikasiAl().addTrustedCertificateFinder(
                "tr.gov.tubitak.uekae.esya.api.certificate.validation.find.certificate.trusted.TrustedCertificateFinderFromFileSystem", parameters);
        }

        /// <summary>
        /// Sets the licence of the files in pBasePath (CBKXMLSigner, handed the same folder, takes it here too).
        /// A licence supplied as bytes in TELRATECUtilities takes precedence. Otherwise license_xml
        /// must exist in pBasePath, or FileStream throws a FileNotFoundException.
        /// </summary>
        internal static void setLicence(string pBasePath)
        {
            // Both paths are rebuilt on every call. The password file is optional, but the licence
            // file is not.
            LICENCE_FILE = Path.Combine(pBasePath, "license_xml");
            PASSWORD_FILE = Path.Combine(pBasePath, "password_txt");
            if (TELRATECUtilities.PARAM_Licence_XML == null)
                setLicence();
            else
                setLicence_byte();
        }

        private static void setLicence()
        {
            using (Stream fis = new FileStream(LICENCE_FILE, FileMode.Open, FileAccess.Read))
            {
                tr.gov.tubitak.uekae.esya.api.common.util.LicenseUtil.setLicenseXml(fis);
            }

            // The whole file is passed as the password, including any trailing newline it
            // contains.
            if (File.Exists(PASSWORD_FILE))
                tr.gov.tubitak.uekae.esya.api.common.util.LicenseUtil.setLicensePassword(File.ReadAllText(PASSWORD_FILE));
        }


        private static void setLicence_byte()
        {
            // Only the licence XML is set on this path. No password file is read.
            Stream fis = new MemoryStream(TELRATECUtilities.PARAM_Licence_XML);
            tr.gov.tubitak.uekae.esya.api.common.util.LicenseUtil.setLicenseXml(fis);
        }

        /// <summary>
        /// İmzalanmış olan imzaya zaman damgası evlerek ESXLong imzas ına dönüşümünü sağlar.
        /// </summary>
        public bool AddTimeStampAndConvertToESXLong(string pSignFile, string pContentFile, string pTimeStampServerHost, string pTimeStampServerUserID, string pTimeStampServerPassword, string pDigestAlgorithm, bool pAddTimeStampToFullSignaturePath, ref byte[] prefSignedData, ref string prefError)
        {
            // If both files exist, both are loaded. If only the signature file exists, the
            // external content is null. If the signature file is missing, the method returns false
            // without touching prefError.
            if (System.IO.File.Exists(pSignFile) && System.IO.File.Exists(pContentFile))
                return AddTimeStampAndConvertToESXLong(System.IO.File.ReadAllBytes(pSignFile), System.IO.File.ReadAllBytes(pContentFile), pTimeStampServerHost, pTimeStampServerUserID, pTimeStampServerPassword, pDigestAlgorithm, pAddTimeStampToFullSignaturePath, ref prefSignedData, ref prefError);
            else if (System.IO.File.Exists(pSignFile))
                return AddTimeStampAndConvertToESXLong(System.IO.File.ReadAllBytes(pSignFile), null, pTimeStampServerHost, pTimeStampServerUserID, pTimeStampServerPassword, pDigestAlgorithm, pAddTimeStampToFullSignaturePath, ref prefSignedData, ref prefError);
            else
                return false;
        }

        /// <summary>
        /// İmzalanmış olan imzaya zaman damgası evlerek ESXLong imzas ına dönüşümünü sağlar.
        /// </summary>
        public bool AddTimeStampAndConvertToESXLong(byte[] content, byte[] externalcontent, string pTimeStampServerHost, string pTimeStampServerUserID, string pTimeStampServerPassword, string pDigestAlgorithm, bool pAddTimeStampToFullSignaturePath, ref byte[] prefSignedData, ref string prefError)
        {
            // The host is lowercased and searched for a substring, so any host containing it takes
            // the first branch. A null host throws here, outside either branch's try block.
            if (pTimeStampServerHost.ToLower().Contains("turktrust"))
                return AddTimeStampAndConvertToESXLong_TURKTRUST(content, externalcontent, pTimeStampServerHost, pTimeStampServerUserID, pTimeStampServerPassword, pDigestAlgorithm, pAddTimeStampToFullSignaturePath, ref prefSignedData, ref prefError);
            else
                return AddTimeStampAndConvertToESXLong_TUBITAK_EGUVEN(content, externalcontent, pTimeStampServerHost, pTimeStampServerUserID, pTimeStampServerPassword, pDigestAlgorithm, pAddTimeStampToFullSignaturePath, ref prefSignedData, ref prefError);
        }

        private bool AddTimeStampAndConvertToESXLong_TURKTRUST(byte[] content, byte[] externalcontent, string pTimeStampServerHost, string pTimeStampServerUserID, string pTimeStampServerPassword, string pDigestAlgorithm, bool pAddTimeStampToFullSignaturePath, ref byte[] prefSignedData, ref string prefError)
        {
            try
            {
                prefError = "";
                ImzaDogrulamaKutuphanesi.ZamanDamgasiNesnesi zamanDamgasiNesnesi = new ImzaDogrulamaKutuphanesi.ZamanDamgasiNesnesi();
                ImzaDogrulamaKutuphanesi.DogrulamaNesnesi dogrulamaNesnesi = new ImzaDogrulamaKutuphanesi.DogrulamaNesnesi();
                // Called before the timestamp request; its result is not used afterwards. If it
                // throws, the catch turns the message chain into prefError.
                byte[][] seriimzalar = ImzaDogrulamaKutuphanesi.DogrulamaNesnesi.imzadanSeriImzalariAl(content);
                zamanDamgasiNesnesi.setWebRequestKeepAlive(false);
                // This branch gives the library only the content, host, user ID and password. The
                // digest name, external content and full-path flag play no part here.
                byte[] timeStampedData = zamanDamgasiNesnesi.tumSeriImzalaraZamanDamgasiEkle(content, pTimeStampServerHost, pTimeStampServerUserID, pTimeStampServerPassword);
                if (timeStampedData != null)
                {
                    prefSignedData = timeStampedData;
                    return true;
                }
                else
                {
                    // A null result means the library failed. Its error code is stored as text in
                    // prefError and the method returns false.
                    Console.WriteLine("ZD Ekleme Hata = " + zamanDamgasiNesnesi.zamanDamgasiIslemiHataKoduAl().ToString());
                    prefError = zamanDamgasiNesnesi.zamanDamgasiIslemiHataKoduAl().ToString();
                    return false;
                }
            }
            catch (Exception ex)
            {
                string errstr = "";
                // Joins the messages of the exception and each inner exception with blank lines,
                // then trims trailing spaces and newlines. For example, an outer "A" with inner
                // "B" gives "A", two newlines, "B".
                while (ex != null)
                {
                    errstr = errstr + ex.Message + Environment.NewLine + Environment.NewLine;

                    ex = ex.InnerException;
                }
                errstr = errstr.TrimEnd((" " + Environment.NewLine).ToCharArray());
                prefError = errstr;
                return false;
            }
        }

        private bool AddTimeStampAndConvertToESXLong_TUBITAK_EGUVEN(byte[] content, byte[] externalcontent, string pTimeStampServerHost, string pTimeStampServerUserID, string pTimeStampServerPassword, string pDigestAlgorithm, bool pAddTimeStampToFullSignaturePath, ref byte[] prefSignedData, ref string prefError)
        {
            try
            {
                if (System.IO.File.Exists(CONFIG_FILE_ADDRESS))
                {
                    log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(CONFIG_FILE_ADDRESS));
                }

                prefError = "";
                // The content must already be encoded signed data. A parse failure lands in the
                // catch and returns false.
                BaseSignedData bsd = new BaseSignedData(content);
                Dictionary<String, Object> parameters = new Dictionary<String, Object>();

                //If you have your own Timestamp Service, you don't need any account
                tr.gov.tubitak.uekae.esya.api.infra.tsclient.TSSettings TSettings = null;
                tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg das = getESYAAlgorithm(pDigestAlgorithm);
                // A blank user ID leaves -1, meaning no account. A non-numeric ID throws
                // FormatException, which the catch turns into a false result.
                int TimeStamp_UserName = -1;
                if (pTimeStampServerUserID.Trim() != "")
                    TimeStamp_UserName = Convert.ToInt32(pTimeStampServerUserID);

                // With an account, SHA384 and SHA512 are kept and every other digest becomes
                // SHA256. For example, "md5" maps to MD5 and then to SHA256. Without an account
                // the mapped digest is used as is, and an empty host leaves TSettings null.
                if (pTimeStampServerHost != "" && TimeStamp_UserName > 0)
                {
                    if (das == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA384 ||
                        das == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA512)
                    {
                    }
                    else
                    {
                        das = tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA256;
                    }

                    TSettings = new tr.gov.tubitak.uekae.esya.api.infra.tsclient.TSSettings(pTimeStampServerHost, TimeStamp_UserName, pTimeStampServerPassword, das);
                }
                else if (pTimeStampServerHost != "")
                    TSettings = new tr.gov.tubitak.uekae.esya.api.infra.tsclient.TSSettings(pTimeStampServerHost, das);

                parameters[EParameters.P_TSS_INFO] = TSettings;
                if (externalcontent != null)
                    parameters[EParameters.P_EXTERNAL_CONTENT] = externalcontent;

                // The cached policy parsed from gPolicy is used here, not OwnPolicy set by
                // SetPolicy.
                parameters[EParameters.P_CERT_VALIDATION_POLICY] = getPolicy();
                parameters[EParameters.P_VALIDATE_TIMESTAMP_WHILE_SIGNING] = true;
                parameters[EParameters.P_TOLERATE_SIGNING_TIME_BY_SECONDS] = tr.gov.tubitak.uekae.esya.api.cmssignature.validation.check.SigningTimeChecker.MAX_SIGNING_TIME_TOLERANCE_IN_SECONDS;

                // For each top-level signer, the loop follows the chain of last counter-signers.
                // For example, for A whose chain is C then E: with the flag set, A, C and E are
                // converted; without it, only E. Counter-signers off that chain are never touched.
                List<Signer> sigList = bsd.getSignerList();
                for (int i = 0; i < sigList.Count; i++)
                {
                    Signer lastSigner = sigList[i];

                    if (pAddTimeStampToFullSignaturePath)
                    {
                        Upgrade_To_ESXLong(parameters, lastSigner);
                    }

                    while (lastSigner.getCounterSigners().Count > 0)
                    {
                        lastSigner = lastSigner.getCounterSigners()[lastSigner.getCounterSigners().Count - 1];

                        if (pAddTimeStampToFullSignaturePath)
                        {
                            Upgrade_To_ESXLong(parameters, lastSigner);
                        }
                    }

                    // son imzacı her türlü denenir
                    if (!pAddTimeStampToFullSignaturePath)
                    {
                        Upgrade_To_ESXLong(parameters, lastSigner);
                    }
                }

                // The container is encoded only after every conversion succeeded. Any failure
                // returns false and leaves prefSignedData unchanged.
                prefSignedData = bsd.getEncoded();
                return true;
            }
            catch (Exception ex)
            {
                string errstr = "";
                while (ex != null)
                {
                    errstr = errstr + ex.Message + Environment.NewLine + Environment.NewLine;

                    ex = ex.InnerException;
                }
                errstr = errstr.TrimEnd((" " + Environment.NewLine).ToCharArray());
                prefError = errstr;
                return false;
            }
        }

        public static string Clean(string data)
        {
            // Null or empty input returns an empty string, and whitespace-only input trims down to
            // an empty string as well.
            if (data == null || string.IsNullOrEmpty(data)) return "";
            return data.Trim();
        }

        private tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg getESYAAlgorithm(string pDigestAlgorithm)
        {
            // The input is upper-cased with a fixed culture and compared against library names
            // with their hyphens removed. A hyphen in the input is kept, so it matches none of
            // those names. An unknown name falls back to SHA1, and a null name throws.
            pDigestAlgorithm = pDigestAlgorithm.ToUpper(new System.Globalization.CultureInfo("en-US"));

            if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA1.ToString())
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA1;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA224.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA224;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA256.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA256;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA384.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA384;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA512.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA512;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.MD5.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.MD5;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.RIPEMD160.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.RIPEMD160;

            return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA1;
        }

        /// <summary>
        /// Synchronized on a static method locks on the type, so concurrent first calls parse the
        /// policy only once.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private static ValidationPolicy getPolicy()
        {
            // The policy is parsed once and cached in a static field. Later changes to gPolicy by
            // a new TELRATECSigner instance do not take effect.
            if (POLICY == null)
            {
                try
                {
                    // The policy text is read as UTF-8. A null gPolicy makes GetBytes throw
                    // ArgumentNullException, which this catch does not cover.
                    MemoryStream fis = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(gPolicy));
                    POLICY = PolicyReader.readValidationPolicy(fis);
                }
                catch (FileNotFoundException e)
                {
                    throw new SystemException("Policy file could not be found", e);
                }
            }
            return POLICY;
        }

        private static void Upgrade_To_ESXLong(Dictionary<String, Object> parameters, Signer lastSigner)
        {
            try
            {
                // Only BES signers are checked for expiry. The check compares local time with the
                // certificate's NotAfter and throws before any timestamp is requested.
                if (lastSigner.getType().name().ToUpper() == "TYPE_BES".ToUpper())
                {
                    if (DateTime.Now.CompareTo(lastSigner.getSignerCertificate().getNotAfter()) > 0)
                        throw new Exception("TELRATEC: Certificate expired. Can not get time stamp to that signature. Certificate expiration: " + lastSigner.getSignerCertificate().getNotAfter().ToString());
                }

                // Conversion uses the shared parameters: timestamp settings, external content,
                // policy and signing-time tolerance.
                lastSigner.convert(ESignatureType.TYPE_ESXLong, parameters);
            }
            catch (Exception ex)
            {
                // An "already ESXLong" message, in any letter case, is ignored, so signers that
                // were upgraded earlier do not fail the batch. Every other error is rethrown to
                // the caller's catch.
                if (ex.Message.ToLower().Contains("already ESXLong".ToLower()))
                {
                    //ignore
                }
                else
                {
                    throw ex;
                }
            }
        }

        /// <summary>
        /// ESXLong sadece zaman damgalama için kullanıldığından ESYA Field'ındaki özetleme algoritmaları kullanılmaz
        /// TimeStampField, DigestAlg.forName("SHA256")
        /// </summary>
        internal static tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg getAlgorithm_forOnlyTimeStamp(string pDigestAlgorithm)
        {
            // Matches names the same way as getESYAAlgorithm, but SHA1 is compared by its
            // hyphen-free name and unknown input falls back to SHA256.
            pDigestAlgorithm = pDigestAlgorithm.ToUpper(new System.Globalization.CultureInfo("en-US"));

            if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA1.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA1;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA224.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA224;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA256.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA256;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA384.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA384;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA512.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA512;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.MD5.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.MD5;
            else if (pDigestAlgorithm == tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.RIPEMD160.getName().Replace("-", ""))
                return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.RIPEMD160;

            return tr.gov.tubitak.uekae.esya.api.crypto.alg.DigestAlg.SHA256;
        }
    }
}
