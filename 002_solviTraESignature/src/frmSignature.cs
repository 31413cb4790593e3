/*
 * Lets the user pick a smart-card reader, a certificate on it and a PIN, then signs a batch of
 * files. On Load, Load_INI_Settings picks one of two setups. With no arguments, a file-picking
 * dialog runs, policy material is written from base64 parameters by CopyAndSetTubitakPolicyFiles,
 * and gIsZip becomes true. With an argument, the named parameter file is read and policy files are
 * downloaded by DownloadAndSetTubitakPolicyFiles. Both setups build gcbksigner and gcbkxmlsigner
 * and set the validation policy that btnSign_Click relies on, while Shown fills the device list
 * and each device change reloads certificates. btnSign_Click checks the PIN, then either signs
 * local files into .p7s, timestamps them and zips the folder for saving, or downloads, signs and
 * uploads files and writes a .rst result file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.common.crypto;
using tr.gov.tubitak.uekae.esya.api.signature;

namespace solviTra.ESignature
{
    public partial class frmSignature : Form
    {
        //Harici veri

        /// <summary>
        /// Parametre ini dosyası biligisi
        /// </summary>
        private static string gParamFileName = "";

        /// <summary>
        /// CMS signer created at the end of either setup method and used for SignerControl, Sign
        /// and AddTimeStampAndConvertToESXLong. If a setup method returns early on a blank
        /// parameter, it stays null, and the call on it inside btnSign_Click throws into that
        /// method's catch, which logs and writes a RES=0 result.
        /// </summary>
        private TELRATECSigner gcbksigner = null;
        /// <summary>
        /// In the shown code it is used only in the non-zip branch, for entries whose name ends in
        /// .xml while the sign type is XAdES.
        /// </summary>
        private CBKXMLSigner gcbkxmlsigner = null;

        /// <summary>
        /// Text of the certificate validation policy, read from the store path and handed to the
        /// TELRATECSigner constructor.
        /// </summary>
        private string gPolicy = "";
        /// <summary>
        /// Text of xmlsignature-config.xml, handed to the CBKXMLSigner constructor.
        /// </summary>
        private string gXmlPolicy = "";
        /// <summary>
        /// Culture passed to both signer constructors; .NET culture names are matched without
        /// regard to case.
        /// </summary>
        private System.Globalization.CultureInfo gCulture = new System.Globalization.CultureInfo("tr-tR");
        /// <summary>
        /// Stays at "1" until Load_INI_Settings reads PARAM_languageCode after setup, so any error
        /// message shown during setup is looked up with "1".
        /// </summary>
        private string gLanguageCode = "1";
        /// <summary>
        /// Null when the parameterless constructor is used, which makes Load_INI_Settings take the
        /// zip path.
        /// </summary>
        private string[] gArgs = null;
        /// <summary>
        /// Set first thing in Load_INI_Settings from the user home folder, since both setup methods
        /// save their downloaded or decoded files here.
        /// </summary>
        private string gStorePath = "";

        /// <summary>
        /// Replaced with a new InfoBox on each sign click; AddDevice_And_Return_Device_Count checks
        /// it for null because it is unset until the first click.
        /// </summary>
        private InfoBox InfoProgress = null;
        /// <summary>
        /// Qualified or financial-seal certificates found by the latest LoadCertificates call,
        /// depending on PARAM_ISFINANCIALSEAL.
        /// </summary>
        List<X509Certificate2> certificates;
        /// <summary>
        /// Rebuilt by each LoadCertificates run that finds certificates, with one entry per
        /// certificate whose issuer CN is not empty.
        /// </summary>
        List<CertificateContainer> listOfCertificates;
        /// <summary>
        /// True only after the no-argument setup path; btnSign_Click uses it to choose between the
        /// local zip flow and the download and upload flow.
        /// </summary>
        private bool gIsZip = false;
        /// <summary>
        /// Raw policy bytes given to TELRATECSigner.SetPolicy; they come from the qualified or the
        /// financial-seal policy file, depending on PARAM_ISFINANCIALSEAL.
        /// </summary>
        private byte[] gPolicyBytes = null;

        /// <summary>
        /// Kök sertifikaların açıldığı ve güvenilir sayıldığı klasör (ayar: TrustedCertificatesFolder)
        /// </summary>
        private static string gTrustedCertificatesFolder = System.Configuration.ConfigurationManager.AppSettings["TrustedCertificatesFolder"] ?? "C:\\IxtaRel\\TrustedCertificates\\";

        /// <summary>
        /// Its numeric values line up with language codes such as the default gLanguageCode of "1".
        /// </summary>
        public enum enLanguage
        {
            Türkçe = 1, English = 2
        }

        /// <summary>
        /// Plain holder filled in LoadCertificates from an X509Certificate2.
        /// </summary>
        private class CertificateContainer
        {
            /// <summary>
            /// Subject CN as cut out by getCN.
            /// </summary>
            public string NameSurname { get; set; }
            /// <summary>
            /// Issuer CN; certificates for which this comes out empty are skipped.
            /// </summary>
            public string Authority { get; set; }
            /// <summary>
            /// Expiry in the format that GetExpirationDateString returns.
            /// </summary>
            public string ValidTo { get; set; }
            /// <summary>
            /// DER encoding from Export(X509ContentType.Cert), which holds no private key.
            /// </summary>
            public byte[] CertBytes { get; set; }
        }

        /// <summary>
        /// Parameterless entry point. Besides focusing the PIN box, it sets process-wide
        /// ServicePointManager options that apply to every later HTTP download and upload in the
        /// process.
        /// </summary>
        public frmSignature()
        {
            InitializeComponent();
            // Server certificates are accepted only when the SSL policy reports no errors.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = new RemoteCertificateValidationCallback(SSLResult);
            // Protocols enabled for outgoing connections opened after this point.
            System.Net.ServicePointManager.SecurityProtocol =
            SecurityProtocolType.Ssl3 |
            SecurityProtocolType.Tls |
            SecurityProtocolType.Tls12;
            // Puts focus on the PIN box at once, so keypad presses and typing go there.
            ActiveControl = txtPassword;
            ActiveControl.Focus();
            gArgs = null;
        }
        /// <summary>
        /// Entry point with arguments. Unlike the other constructor, it leaves the
        /// ServicePointManager settings as they are.
        /// </summary>
        public frmSignature(string[] pArgs)
        {
            InitializeComponent();
            ActiveControl = txtPassword;
            ActiveControl.Focus();
            // Only the first element is read later, as the parameter file path; a null or empty
            // array still leads to the zip path.
            gArgs = pArgs;
        }



        /// <summary>
        /// Ini dosyasi icindeki parametreleri okuyan fonksiyon
        /// </summary>
        private void Load_INI_Settings(string[] args)
        {
            // Taken before branching because both setup methods write into this folder.
            gStorePath = TELRATECUtilities.getUserHomeFolder();

            //EXCELDE EKLEME ISLEMI ICIN GELEN ARGS KONTROLU YAPILDI.
            if (args == null || args.Length == 0)
            {
                // Modal dialog; its FileResult decides whether the process ends or the setup
                // continues.
                frmAddFile eFormAddZipFile = new frmAddFile();
                eFormAddZipFile.ShowDialog();
                // Cancel, Abort and Retry all end the process at once through Environment.Exit(0),
                // with exit code 0, before the main form is shown.
                if (eFormAddZipFile.FileResult == DialogResult.Cancel)
                {
                    Utilities.ShowMessageInfoError(".zip dosyası yüklenirken hata oluştu.", false);
                    Environment.Exit(0);
                }
                else if (eFormAddZipFile.FileResult == DialogResult.Abort || eFormAddZipFile.FileResult == DialogResult.Retry)
                {
                    Utilities.ShowMessageInfoError("İşlem iptal edildi.", false);
                    Environment.Exit(0);
                }
                // In this mode the parameter file comes from
                // TELRATECUtilities.PARAM_Ini_File_Path, not from args, and gParamFileName stays
                // empty, so a writeResultFile call from btnSign_Click's catch would write a file
                // named ".rst" in the current directory.
                TELRATECUtilities.Log("ESignature ini file path: " + TELRATECUtilities.PARAM_Ini_File_Path);
                // Must come before CopyAndSetTubitakPolicyFiles, because that method reads the
                // PARAM_ values this call fills.
                Utilities.parameterInit(false, TELRATECUtilities.PARAM_Ini_File_Path);

                CopyAndSetTubitakPolicyFiles();

                // Set even when CopyAndSetTubitakPolicyFiles returned early on a blank parameter.
                gIsZip = true;
            }
            else
            {
                // Only the first argument is used; any further arguments are ignored.
                gParamFileName = args[0];
                TELRATECUtilities.Log("ESignature ini file path: " + gParamFileName);
                Utilities.parameterInit(false, gParamFileName);

                // Must follow parameterInit, since the download URLs are PARAM_ values.
                DownloadAndSetTubitakPolicyFiles();
            }

            // Read only after setup, so the controls are relabelled in the chosen language here,
            // but the setup messages above were not.
            gLanguageCode = TELRATECUtilities.PARAM_languageCode;
            Set_Resources(gLanguageCode);
        }

        /// <summary>
        /// Zip-mode setup. PARAM_url1, url2, url5 and url6 carry base64 content here rather than
        /// URLs, while url7 and url8 are still downloaded. Each blank parameter shows a message and
        /// returns, which skips every later step, including signer construction and SetPolicy.
        /// </summary>
        private void CopyAndSetTubitakPolicyFiles()
        {
            if (TELRATECUtilities.PARAM_url1.ToString().Trim() != string.Empty)
            {
                // The license stays in memory in PARAM_Licence_XML and is not written to disk on
                // this path. Text that is not valid base64 makes Convert.FromBase64String throw
                // out of Load.
                byte[] lisans_xml_bytes = Convert.FromBase64String(TELRATECUtilities.PARAM_url1.ToString());
                TELRATECUtilities.PARAM_Licence_XML = lisans_xml_bytes;

                TELRATECUtilities.Log("lisans_xml GetURL : " + TELRATECUtilities.PARAM_url1);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Licence_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("lisans_xml indirmede hata oluştu.");
                return;
            }

            if (TELRATECUtilities.PARAM_url2.Trim() != string.Empty)
            {
                Utilities.fileDownload_From_Base64(TELRATECUtilities.PARAM_url2, Path.Combine(gStorePath, "certval-policy_xml"));
                // This path never creates the license folder, so if it is missing the copy fails
                // and CopyPolicyFilesStorePath2Startup only logs the failure.
                CopyPolicyFilesStorePath2Startup(Path.Combine(gStorePath, "certval-policy_xml"), Path.Combine(Path.Combine(Application.StartupPath, "license"), "certval-policy_xml"));
                TELRATECUtilities.Log("certval-policy_xml GetURL" + TELRATECUtilities.PARAM_url2);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("certval-policy_xml indirmede hata oluştu.");
                return;
            }
            //RootCertificates.zip sabit path localden alinacaktir.
            if (TELRATECUtilities.PARAM_url5.Trim() != string.Empty)
            {
                // The archive is written to the store path and unpacked into
                // gTrustedCertificatesFolder only if the file exists after the write.
                string path = Path.Combine(gStorePath, "RootCertificates.zip");
                bool isUnzipPathTooLong = false;
                Utilities.fileDownload_From_Base64(TELRATECUtilities.PARAM_url5.Trim(), Path.Combine(gStorePath, "RootCertificates.zip"));
                if (File.Exists(path))
                    TELRATECUtilities.Unzip(path, gTrustedCertificatesFolder, ref isUnzipPathTooLong);
                TELRATECUtilities.Log("RootCertificates GetURL " + path);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_RootCertificates_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("RootCertificates indirmede hata oluştu.");
                return;
            }

            //SertifikaDeposu.svt path local olarak Parametre dosyasindaki SertDeposuTxtFilePath path indirilecektir.
            if (TELRATECUtilities.PARAM_url6.Trim() != string.Empty)
            {
                // The check is made on the marker file named by PARAM_Sd_Txt_File_Name, not on the
                // .svt file. Once the marker exists, later runs skip this download.
                if (!File.Exists(Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name)))
                {
                    Utilities.fileDownload_From_Base64(TELRATECUtilities.PARAM_url6, Path.Combine(gStorePath, "SertifikaDeposu.svt"));
                    TELRATECUtilities.Log("SertifikaDeposu.svt GetURL" + TELRATECUtilities.PARAM_url6);

                    // An empty marker file is written after the download, so the next run skips
                    // it.
                    string path = Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name);
                    if (!File.Exists(path))
                        File.WriteAllText(path, "");
                }
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_SertifikaDeposu_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("SertifikaDeposu.svt indirmede hata oluştu.");
                return;
            }

            if (TELRATECUtilities.PARAM_url7.Trim() != string.Empty)
            {
                // Unlike the steps above, url7 is treated as a real URL.
                Utilities.fileDownload(TELRATECUtilities.PARAM_url7, Path.Combine(gStorePath, "xmlsignature-config.xml"));
                CopyPolicyFilesStorePath2Startup(Path.Combine(gStorePath, "xmlsignature-config.xml"), Path.Combine(Path.Combine(Application.StartupPath, "license"), "xmlsignature-config.xml"));
                TELRATECUtilities.Log("xmlsignature-config_xml GetURL" + TELRATECUtilities.PARAM_url7);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("xmlsignature-config_xml indirmede hata oluştu.");
                return;
            }
            // Both policy texts are read from the store path, so they do not depend on whether the
            // copy into the license folder worked.
            gPolicy = File.ReadAllText(Path.Combine(gStorePath, "certval-policy_xml"));
            gXmlPolicy = File.ReadAllText(Path.Combine(gStorePath, "xmlsignature-config.xml"));

            // Both signers are built on the license folder and given the hash list "SHA1,MD5".
            gcbksigner = new TELRATECSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gPolicy, gCulture);
            gcbkxmlsigner = new CBKXMLSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gXmlPolicy, gCulture);

            // Compared after Trim and ToLower, so " False " counts as "false" and selects the
            // qualified policy. Any other value, including an empty one, selects the
            // financial-seal policy.
            if (TELRATECUtilities.PARAM_ISFINANCIALSEAL.Trim().ToLower() == "false")//Yüklenen dosya mali mühür mü CONTROL ET
            {
                gPolicyBytes = File.ReadAllBytes(Path.Combine(gStorePath, "certval-policy_xml"));
                TELRATECSigner.SetPolicy(false, gTrustedCertificatesFolder, gPolicyBytes);
            }
            else
            {
                // The zip carries no financial seal policy: it is fetched as in args mode.
                Utilities.fileDownload(TELRATECUtilities.PARAM_url8.ToString(), Path.Combine(gStorePath, "certval-policy-malimuhur.xml"));
                // If the url8 download produced no file, ReadAllBytes throws and the exception
                // leaves Load.
                gPolicyBytes = File.ReadAllBytes(Path.Combine(gStorePath, "certval-policy-malimuhur.xml"));
                TELRATECSigner.SetPolicy(false, gTrustedCertificatesFolder, gPolicyBytes);
            }
        }


        /// <summary>
        /// Replaces pDestinationFile with a copy of pSourceFile and never lets an exception out. A
        /// failed delete is ignored; the copy runs without overwrite, so if the old file is still
        /// there or the folder is missing, the copy fails and only a log line records it.
        /// </summary>
        private void CopyPolicyFilesStorePath2Startup(string pSourceFile, string pDestinationFile)
        {
            if (File.Exists(pDestinationFile))
            {
                try
                {
                    File.Delete(pDestinationFile);
                }
                catch
                {

                }
            }

            try
            {
                File.Copy(pSourceFile, pDestinationFile);
            }
            catch
            {
                TELRATECUtilities.Log("CopyPolicyFilesStorePath2Startup source : " + pSourceFile + " --> " + pDestinationFile);
            }

        }

        /// <summary>
        /// Parameter-file setup: each PARAM_url value is a URL downloaded with
        /// Utilities.fileDownload. As in the zip path, a blank parameter shows a message and
        /// returns, skipping the signer construction at the end.
        /// </summary>
        private void DownloadAndSetTubitakPolicyFiles()
        {
            // Only the exact pair "<br><br>" becomes a line break; a single "<br>" is left in the
            // label text.
            lbldisclaimerMesaji.Text = TELRATECUtilities.PARAM_DisclaimerMesaji.Replace("<br><br>",Environment.NewLine);

            // Created here so later copies into the license folder have a target.
            string licenseDownloadFolder = Path.Combine(Application.StartupPath, "license");
            if (!Directory.Exists(licenseDownloadFolder))
            {
                Directory.CreateDirectory(licenseDownloadFolder);
            }

            if (TELRATECUtilities.PARAM_url1.ToString().Trim() != string.Empty)
            {
                // Saved as "license_xml" and then copied in the same folder under the name
                // "lisans_xml", so both files end up in the license folder.
                Utilities.fileDownload(TELRATECUtilities.PARAM_url1.ToString(), Path.Combine(licenseDownloadFolder, "license_xml"));
                CopyPolicyFilesStorePath2Startup(Path.Combine(licenseDownloadFolder, "license_xml"), Path.Combine(Path.Combine(Application.StartupPath, "license"), "lisans_xml"));
                TELRATECUtilities.Log("lisans_xml GetURL : " + TELRATECUtilities.PARAM_url1);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Licence_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("lisans_xml indirmede hata oluştu.");
                return;
            }

            if (TELRATECUtilities.PARAM_url2.Trim() != string.Empty)
            {
                Utilities.fileDownload(TELRATECUtilities.PARAM_url2, Path.Combine(gStorePath, "certval-policy_xml"));
                CopyPolicyFilesStorePath2Startup(Path.Combine(gStorePath, "certval-policy_xml"), Path.Combine(Path.Combine(Application.StartupPath, "license"), "certval-policy_xml"));
                TELRATECUtilities.Log("certval-policy_xml GetURL" + TELRATECUtilities.PARAM_url2);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("certval-policy_xml indirmede hata oluştu.");
                return;
            }

            // url5 must carry an "MD5=" hash; without "MD5" in the text, the method stops in the
            // else branch as if the parameter were blank.
            if (TELRATECUtilities.PARAM_url5.Trim() != string.Empty && TELRATECUtilities.PARAM_url5.Contains("MD5"))
            {
                // Takes everything from the first "MD5" to the end and drops "MD5=". For a URL
                // ending in "?id=3&MD5=ab12", md5String is "ab12"; any text after the hash would
                // also end up in md5String.
                string md5String = TELRATECUtilities.PARAM_url5.Substring(TELRATECUtilities.PARAM_url5.IndexOf("MD5")).Replace("MD5=", "");
                // Removes "&MD5=ab12" to give the URL that is downloaded. The hash is stripped
                // only when it follows "&", so a URL that has the hash right after "?" is
                // downloaded unchanged.
                string url5New = TELRATECUtilities.PARAM_url5.Replace("&MD5=" + md5String, "");

                bool isRootCertificatesDownloadNeeded = false;
                string path = Path.Combine(gStorePath, "RootCertificates.zip");
                // The archive is downloaded again when it is missing or when its hash differs, by
                // exact string comparison, from the one in the URL.
                if (File.Exists(path))
                {
                    string md5 = TELRATECUtilities.GetMD5Hash(path);
                    if (md5 != md5String)
                        isRootCertificatesDownloadNeeded = true;
                }
                else
                    isRootCertificatesDownloadNeeded = true;



                // Unzipping happens only after a new download; when the stored archive already
                // matches, the trusted folder is left as it is.
                if (isRootCertificatesDownloadNeeded)
                {
                    Utilities.fileDownload(url5New, Path.Combine(gStorePath, "RootCertificates.zip"));

                    bool isUnzipPathTooLong = false;
                    if (File.Exists(path))
                        TELRATECUtilities.Unzip(path, gTrustedCertificatesFolder, ref isUnzipPathTooLong);

                    TELRATECUtilities.Log("RootCertificates GetURL " + url5New);
                }
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("RootCertificates indirmede hata oluştu.");
                return;
            }

            //SertifikaDeposu.svt path local olarak Parametre dosyasindaki SertDeposuTxtFilePath path indirilecektir.
            if (TELRATECUtilities.PARAM_url6.Trim() != string.Empty)
            {
                // Same rule as in the zip path: the marker file, not the .svt file, decides
                // whether to download.
                if (!File.Exists(Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name)))
                {
                    Utilities.fileDownload(TELRATECUtilities.PARAM_url6, Path.Combine(gStorePath, "SertifikaDeposu.svt"));
                    TELRATECUtilities.Log("SertifikaDeposu.svt GetURL" + TELRATECUtilities.PARAM_url6);

                    string path = Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name);
                    if (!File.Exists(path))
                        File.WriteAllText(path, "");
                }
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_SertifikaDeposu_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("SertifikaDeposu.svt indirmede hata oluştu.");
                return;
            }

            if (TELRATECUtilities.PARAM_url7.Trim() != string.Empty)
            {
                Utilities.fileDownload(TELRATECUtilities.PARAM_url7, Path.Combine(gStorePath, "xmlsignature-config.xml"));
                CopyPolicyFilesStorePath2Startup(Path.Combine(gStorePath, "xmlsignature-config.xml"), Path.Combine(Path.Combine(Application.StartupPath, "license"), "xmlsignature-config.xml"));
                TELRATECUtilities.Log("xmlsignature-config_xml GetURL" + TELRATECUtilities.PARAM_url7);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("xmlsignature-config_xml indirmede hata oluştu.");
                return;
            }

            // Required in this mode even when PARAM_ISFINANCIALSEAL selects the qualified policy.
            if (TELRATECUtilities.PARAM_url8.Trim() != string.Empty)
            {
                Utilities.fileDownload(TELRATECUtilities.PARAM_url8, Path.Combine(gStorePath, "certval-policy-malimuhur.xml"));
                CopyPolicyFilesStorePath2Startup(Path.Combine(gStorePath, "certval-policy-malimuhur.xml"), Path.Combine(Path.Combine(Application.StartupPath, "license"), "certval-policy-malimuhur.xml"));
                TELRATECUtilities.Log("certval-policy-malimuhur.xml GetURL : " + TELRATECUtilities.PARAM_url8);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("certval-policy-malimuhur.xml indirmede hata oluştu.");
                return;
            }

            gPolicy = File.ReadAllText(Path.Combine(gStorePath, "certval-policy_xml"));
            // Unlike the zip path, this reads the copy in the license folder, so it sees whatever
            // CopyPolicyFilesStorePath2Startup managed to place there.
            gXmlPolicy = File.ReadAllText(Path.Combine(Application.StartupPath, "license") + @"\xmlsignature-config.xml");

            gcbksigner = new TELRATECSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gPolicy, gCulture);
            gcbkxmlsigner = new CBKXMLSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gXmlPolicy, gCulture);

            // Same case-insensitive "false" test as in the zip path, choosing between the
            // qualified and the financial-seal policy.
            if (TELRATECUtilities.PARAM_ISFINANCIALSEAL.Trim().ToLower() == "false")//Yüklenen dosya mali mühür mü CONTROL ET
            {
                gPolicyBytes = File.ReadAllBytes(Path.Combine(gStorePath, "certval-policy_xml"));
                TELRATECSigner.SetPolicy(false, gTrustedCertificatesFolder, gPolicyBytes);
            }
            else
            {
                gPolicyBytes = File.ReadAllBytes(Path.Combine(gStorePath, "certval-policy-malimuhur.xml"));
                TELRATECSigner.SetPolicy(false, gTrustedCertificatesFolder, gPolicyBytes);
            }

        }

        /// <summary>
        /// Tüm Cihazları yükleyen fonksiyon
        /// </summary>
        private void Load_Devices()
        {
            // Setting SelectedIndex to 0 inside AddDevice_And_Return_Device_Count raises
            // cmbDevice_SelectedIndexChanged, which loads certificates with pChangeDevice true.
            // The call below then loads them again for index 0 with pChangeDevice false.
            cmbDevice.Items.Clear();
            int adeviceCount = AddDevice_And_Return_Device_Count();
            if (adeviceCount > 0)
            {
                LoadCertificates(0, false);
            }
        }

        #region Button ClickEvents

        /// <summary>
        /// İlgili Button'a basıldığında KeyPressEvent'i RaiseEvent(Tetiklenme) etmesi için Button Text'ini Forme yollayan method
        /// </summary>
        private void Button_Click(object sender, EventArgs e)
        {
            // The cast requires the handler to be attached to Button-derived controls only; the
            // designer attaches it to the ten digit keys.
            Button btn = (Button)sender;

            //Buraya basılan ilk tuşta focus gitmiyordu eklenme nedeni budur
            this.ActiveControl = txtPassword;
            // Focus must be on the PIN box before SendKeys, or the digit would go to the button
            // just clicked.
            this.ActiveControl.Focus();
            // Sends the button text as keystrokes to the focused control. Digits have no special
            // meaning to SendKeys, unlike characters such as + ^ % ~ and braces.
            SendKeys.Send(btn.Text);
        }

        #endregion

        /// <summary>
        /// TextBox1 nesnesinin tipi değiştirilemediği için Formun Enter'da tetiklenmesini sağlar
        /// </summary>
        /// <param name="sender"></param>
        private void txtPassword_Enter(object sender, EventArgs e)
        {
            // Keeps ActiveControl on the PIN box whenever it gains focus.
            this.ActiveControl = (Control)sender;
        }

        private void txtPassword_KeyPress(object sender, KeyPressEventArgs e)
        {
        }

        /// <summary>
        /// Form içindeki Button'lar RaiseEvent kontrolüne göre Text'leri yazarlar, Enter'a basıldığında TextBox 'dan Password alınıp, imzalanır
        /// </summary>
        private void btnSign_Click(object sender, EventArgs e)
        {
            // Created before validation, so a click that fails a check still replaces the previous
            // InfoBox without starting it.
            InfoProgress = new InfoBox("İmza ");

            // Only the device index is passed to SignerControl and Sign below; the certificate
            // combo is checked for a selection, but its index is not passed on.
            if (cmbCertificate.SelectedIndex == -1)
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Select_Certificate", gLanguageCode), false);
                return;
            }

            //MALI MÜHÜRÜN İMZALAMA İŞLEMİ İÇİN GEREKLİ CONTROL
            if (TELRATECUtilities.PARAM_beklenenTCKN != "" && TELRATECUtilities.PARAM_beklenenTCKN != "-")
            {
                // CERTIFICATE_TCNO holds the serial number of the last certificate that
                // LoadCertificates listed. An expected value of "" or "-" skips this check.
                if (TELRATECUtilities.PARAM_beklenenTCKN != TELRATECUtilities.CERTIFICATE_TCNO)
                {
                    Utilities.ShowMessageInfoError("E-İmza token'ındaki T.C. Kimlik Numarası gönderilen kullanıcı ile aynı değil. İmzalama işlemini gerçekleştiremezsiniz. ", false);
                    return;
                }
            }

            // Checked before the progress window starts, so this return needs no EndThread call.
            if (txtPassword.Text == "")
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Enter_Password", gLanguageCode), true);
                return;
            }
            try
            {
                // Every exit from here on, including the catch, calls InfoProgress.EndThread.
                InfoProgress.StartThread();

                TELRATECUtilities.Log("StartThread");
                InfoProgress.ChangeText("İmzalama başlıyor.");

                string zErr = "";
                ECertificate lSertifika = null;
                BaseSigner signer = null;
                TELRATECUtilities.Log("1");
                // Checks the PIN against the chosen device and returns the certificate and signer
                // objects that the XAdES branch uses later. On failure the PIN box is cleared and
                // zErr is shown.
                bool isSignerControlSuccess = gcbksigner.SignerControl(txtPassword.Text, cmbDevice.SelectedIndex, ref lSertifika, ref signer, ref zErr);
                TELRATECUtilities.Log("2");
                if (!isSignerControlSuccess)
                {
                    txtPassword.Text = "";
                    Utilities.ShowMessageInfoError(zErr);
                    InfoProgress.EndThread();
                    return;
                }


                if (gIsZip)
                {
                    // In zip mode the entries are local file paths, read directly from disk.
                    for (int i = 0; i < TELRATECUtilities.PARAM_fileDownloadURL.Length; i++)
                    {
                        string filePath = TELRATECUtilities.PARAM_fileDownloadURL[i];
                        int maxCount = TELRATECUtilities.PARAM_fileDownloadURL.Length;
                        TELRATECUtilities.Log("İmzlanacak dosya path : " + filePath);
                        bool isP7SFile = false;
                        // The match is case-sensitive, so ".P7S" counts as a plain file.
                        if (filePath.EndsWith(".p7s"))
                            isP7SFile = true;

                        byte[] zData = null;

                        // Both branches read the same bytes; the .p7s branch only adds a size log
                        // line.
                        if (isP7SFile)
                        {
                            zData = File.ReadAllBytes(filePath);
                            TELRATECUtilities.Log("data_to_sign count : " + zData.Count().ToString());
                        }
                        else
                        {
                            zData = File.ReadAllBytes(filePath);
                        }

                        // Shows progress as position over total; the second of five files appears
                        // as "2/5".
                        InfoProgress.ChangeText("Dosyalar imzalanıyor." + (i + 1).ToString() + "/" + maxCount.ToString());
                        TELRATECUtilities.Log("Dosyalar imzalanıyor. İmzalanan dosya : " + filePath);

                        string zStrError = "";
                        // The PIN and device index are passed again for every file.
                        byte[] Signed_Data = gcbksigner.Sign(zData, txtPassword.Text, cmbDevice.SelectedIndex, filePath, ref zStrError);
                        // Failure is detected only by a non-empty zStrError. The current input
                        // file is deleted, while files signed earlier in the loop keep their .p7s
                        // output.
                        if (!string.IsNullOrEmpty(zStrError))
                        {
                            InfoProgress.EndThread();
                            Utilities.ShowMessageInfoError(zStrError);
                            //Hata oluştu İmzalanmamış dosyaları temizle!
                            if (Utilities.File_Exists(filePath))
                            {
                                Utilities.Delete_File(filePath);
                            }
                            return;
                        }

                        // "a.pdf" is written as "a.pdf.p7s"; a .p7s input is overwritten in place
                        // with the new signature.
                        if (!isP7SFile)
                            filePath = filePath + ".p7s";

                        TELRATECUtilities.writeFile(Signed_Data, filePath);

                        // The content path is the signature path with every ".p7s" removed, so
                        // "doc.pdf.p7s" pairs with "doc.pdf". When that file is missing,
                        // addTimeStamp sends no content.
                        addTimeStamp(filePath, filePath.Replace(".p7s", ""));
                    }

                    txtPassword.Text = "";

                    InfoProgress.EndThread();
                    Utilities.ShowMessageInfoError("İmza işleminiz başarılı bir şekilde tamamlanmıştır. Lütfen dosyayı kaydedeceğiniz yolu belirleyiniz. ", true);
                    
                    // The folder of the first entry is zipped as a whole, including the unsigned
                    // originals next to the .p7s files.
                    string directoryPath = Path.GetDirectoryName(TELRATECUtilities.PARAM_fileDownloadURL[0]);

                    // The folder is deleted recursively only if the zip was saved; cancelling the
                    // save dialog leaves it in place.
                    bool isZipSaved = ZipFileSave(directoryPath);

                    if (isZipSaved && Directory.Exists(directoryPath))
                        Directory.Delete(directoryPath, true);

                    Close();
                }
                else
                {
                    //EXCELDEN ÇAĞIRILAN YER BURASIDIR. 
                    List<FileStream> fileList = new List<FileStream>();
                    // Overwritten after each file, so the result file records the time the last
                    // file finished signing.
                    string timeNow = "";

                    for (int i = 0; i < TELRATECUtilities.PARAM_fileDownloadURL.Length; i++)
                    {
                        TELRATECUtilities.Log("3");
                        string tempFilePath = "";

                        // PARAM_IS_ALREADY_SIGNED, PARAM_SOLVERAID and PARAM_fileDownloadURL are
                        // read by the same index, so a shorter array throws into the catch. The
                        // name chosen here is the one the download is saved under: an
                        // already-signed detached entry gets ".p7s" for XML or ".pdf.p7s"
                        // otherwise.
                        if (TELRATECUtilities.PARAM_IS_ALREADY_SIGNED[i] == "1" && TELRATECUtilities.GetSignMode(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_DETACHED))
                        {
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml")
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".p7s");
                            else
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");
                        }
                        else
                        {
                            // For a new signature, an XML entry under XAdES keeps its own name;
                            // any other entry gets ".pdf", so "17" becomes "17.pdf" in
                            // TEMP_FOLDER. CombineInFolder throws if the name leads outside
                            // TEMP_FOLDER.
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i]);
                            else
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf");
                        }

                        InfoProgress.ChangeText("Dosyalar indiriliyor.");
                        Utilities.fileDownload(TELRATECUtilities.PARAM_fileDownloadURL[i], tempFilePath);
                        TELRATECUtilities.Log("Dosya indirildi. Path : " + tempFilePath);

                        TELRATECUtilities.Log("TELRATECUtilities.TEMP_FOLDER : " + tempFilePath);


                        byte[] dataToSign = null;

                        // The whole downloaded file is loaded into memory before signing.
                        dataToSign = File.ReadAllBytes(tempFilePath);

                        InfoProgress.ChangeText("Dosyalar imzalanıyor.");
                        TELRATECUtilities.Log("Dosyalar imzalanıyor.");
                        string zStrError = "";

                        byte[] Signed_Data = null;

                        // The XAdES path reuses the certificate and signer from SignerControl and
                        // never sets zStrError, so its failures reach the catch as exceptions.
                        if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                            Signed_Data = gcbkxmlsigner.Sign(lSertifika, signer, tempFilePath, dataToSign);
                        else
                            Signed_Data = gcbksigner.Sign(dataToSign, txtPassword.Text, cmbDevice.SelectedIndex, tempFilePath, ref zStrError);


                        timeNow = DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss");
                        // Only the downloaded file for this entry is deleted. Files signed earlier
                        // stay in TEMP_FOLDER, and the streams already opened on them stay in
                        // fileList.
                        if (!string.IsNullOrEmpty(zStrError))
                        {
                            InfoProgress.EndThread();
                            Utilities.ShowMessageInfoError(zStrError);
                            //Hata oluştu İmzalanmamış dosyaları temizle!
                            if (Utilities.File_Exists(tempFilePath))
                            {
                                Utilities.Delete_File(tempFilePath);
                            }
                            return;
                        }

                        string signedFilePath = "";

                        TELRATECUtilities.Log("Temp p7s path1 : " + TELRATECUtilities.PARAM_SOLVERAID[i]);
                        // XAdES output goes next to the entry's folder with "_sig.xml" added, so
                        // "a/b.xml" becomes "a/b.xml_sig.xml" under TEMP_FOLDER. Any other entry
                        // gets ".pdf.p7s", which for an already-signed detached non-XML entry is
                        // the same path as its download, so the new signature replaces it.
                        if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                            signedFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, Path.Combine(Path.GetDirectoryName(TELRATECUtilities.PARAM_SOLVERAID[i]), Path.GetFileNameWithoutExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) + ".xml_sig.xml"));
                        else
                            signedFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");

                        TELRATECUtilities.Log("Temp p7s path : " + signedFilePath);

                        TELRATECUtilities.writeFile(Signed_Data, signedFilePath);

                        // Opened read-only and kept in fileList for the single upload after the
                        // loop.
                        fileList.Add(new FileStream(signedFilePath, FileMode.Open, FileAccess.Read));
                    }

                    txtPassword.Text = "";
                    TELRATECUtilities.Log("Dosyalar imzalandı.");
                    InfoProgress.ChangeText("Dosyalar gönderiliyor.");
                    TELRATECUtilities.Log("Dosyalar gönderiliyor.");
                    // Upload starts only after every file has signed, so a failure part way
                    // through uploads nothing.
                    TELRATECUtilities.uploadFiles(new Uri(TELRATECUtilities.PARAM_fileUploadURL), fileList);
                    TELRATECUtilities.Log("Dosyalar gönderildi.");

                    InfoProgress.EndThread();
                    TELRATECUtilities.Log("EndThread2");

                    // Builds the same names as the signing loop to delete both the downloaded and
                    // the signed temp files.
                    for (int i = 0; i < TELRATECUtilities.PARAM_SOLVERAID.Length; i++)
                    {

                        string tempFilePath = "";

                        if (TELRATECUtilities.PARAM_IS_ALREADY_SIGNED[i] == "1" && TELRATECUtilities.GetSignMode(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_DETACHED))
                        {
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml")
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".p7s");
                            else
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");
                        }
                        else
                        {
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i]);
                            else
                                tempFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf");
                        }

                        string signedFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");
                        if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                            signedFilePath = CombineInFolder(TELRATECUtilities.TEMP_FOLDER, Path.Combine(Path.GetDirectoryName(TELRATECUtilities.PARAM_SOLVERAID[i]), Path.GetFileNameWithoutExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) + ".xml_sig.xml"));

                        if (Utilities.File_Exists(tempFilePath))
                        {
                            Utilities.Delete_File(tempFilePath);
                        }
                        if (Utilities.File_Exists(signedFilePath))
                        {
                            Utilities.Delete_File(signedFilePath);
                        }
                    }

                    // On success DATA holds "SignerName#" plus the name, then "@:@SignDate#" plus
                    // the dd.MM.yyyy HH:mm:ss time. The name is the CN of the last certificate
                    // LoadCertificates listed.
                    writeResultFile(true, TELRATECUtilities.CERTIFICATE_SIGNERNAME, "SignerName#" + TELRATECUtilities.CERTIFICATE_SIGNERNAME + "@:@SignDate#" + timeNow);
                    Close();

                }
            }
            catch (Exception ex)
            {

                // The form stays open after a failure, so the user can try again; the result file
                // is overwritten with RES=0.
                TELRATECUtilities.Log("İmza işleminde hata oluştu. ex: " + ex.ToString());
                InfoProgress.EndThread();
                writeResultFile(false, TELRATECUtilities.CERTIFICATE_SIGNERNAME, "SignerName#" + TELRATECUtilities.CERTIFICATE_SIGNERNAME);
                TELRATECUtilities.Log("EndThread3");
            }
        }

        /// <summary>
        /// Zips the files directly inside pDirectoryPath, not its subfolders, into a user-chosen
        /// file. Returns false when the dialog is cancelled or zipping reports an error, and true
        /// if the folder does not exist, since strError stays empty.
        /// </summary>
        private bool ZipFileSave(string pDirectoryPath)
        {
            List<string> filelist = new List<string>();
            string strError = "";
            if (Directory.Exists(pDirectoryPath))
            {
                foreach (string file in Directory.GetFiles(pDirectoryPath))
                {
                    filelist.Add(file);
                }

                SaveFileDialog sf = new SaveFileDialog();
                // Suggests the folder name plus "_Signed.zip"; a folder named batch7 gives
                // "batch7_Signed.zip".
                sf.FileName = Path.GetFileName(pDirectoryPath) + "_Signed.zip";
                if (sf.ShowDialog() != DialogResult.OK)
                    return false;
                TELRATECUtilities.Zip_Files(filelist, sf.FileName, ref strError);
                if (strError == "")
                    Utilities.ShowMessageInfoError(sf.FileName + " yoluna başarılı bir şekilde kaydedilmiştir.", true);
                else
                    Utilities.ShowMessageInfoError(".Zip dosyası oluşturulurken hata oluştu. " + strError);
            }
            return strError == "";
        }

        private void writeResultFile(bool pIsSuccess, string pCertificateInfo, string pLogData)
        {

            // The result file sits next to the parameter file, so "job.ini" gives "job.ini.rst".
            string resultFileName = gParamFileName + ".rst";
            TELRATECUtilities.Log("resultFileName : " + resultFileName);

            string strData = "";

            // Writes three CRLF-ended lines (RES=1 or RES=0, CERT= and DATA=) and replaces any
            // earlier file with the same name.
            if (pIsSuccess)
                strData = strData + "RES=1" + "\r\n";
            else
                strData = strData + "RES=0" + "\r\n";

            strData = strData + "CERT=" + pCertificateInfo + "\r\n";
            strData = strData + "DATA=" + pLogData + "\r\n";

            File.WriteAllText(resultFileName, strData);
        }

        /// <summary>
        /// Cihazdaki Sertifikaları Yükleyen method
        /// </summary>
        private void LoadCertificates(int pindex, bool pChangeDevice)
        {
            try
            {
                // pChangeDevice is true when the call comes from a change in the device combo and
                // false from Load_Devices.
                SmartCardManager aSmartCardManager = SmartCardManager.getInstance(pindex, pChangeDevice);
                List<byte[]> rawCertList = aSmartCardManager.GetAllCerts();
                // Same case-insensitive "false" rule as the policy choice, so the listed
                // certificates and the active policy both follow PARAM_ISFINANCIALSEAL.
                if (TELRATECUtilities.PARAM_ISFINANCIALSEAL.Trim().ToLower() == "false")
                    certificates = SmartCardManager.GetQualifiedCertificates(rawCertList);
                else
                    certificates = SmartCardManager.GetFinancialSealCertificates(rawCertList);

                // Returns before cmbCertificate is cleared, so the combo keeps its earlier
                // entries, while cmbDevice_SelectedIndexChanged has already set its selection to
                // -1.
                if (certificates.Count <= 0)
                {
                    Utilities.ShowMessageInfoError("Sertifika yüklenirken sorunla karşılaşıldı. E-İmza için gerekli yüklemelerin yapıldığını kontrol ediniz.", true);
                    TELRATECUtilities.Log("LoadCertificates : Sertifika yüklenirken hata oluştu.");
                    aSmartCardManager.logout();
                    return;
                }

                listOfCertificates = new List<CertificateContainer>();

                cmbCertificate.Items.Clear();
                foreach (X509Certificate2 c in certificates)
                {
                    // Certificates with an empty issuer CN are neither listed nor used for the
                    // values set below.
                    string certAuthority = getCN(c.Issuer);
                    if (!string.IsNullOrEmpty(certAuthority))
                    {
                        CertificateContainer cc = new CertificateContainer();
                        cc.NameSurname = getCN(c.Subject);
                        cc.Authority = certAuthority;
                        cc.ValidTo = c.GetExpirationDateString();
                        cc.CertBytes = c.Export(X509ContentType.Cert);
                        listOfCertificates.Add(cc);



                        // Display text is serial number, country, locality and CN, joined with " -
                        // ".
                        cmbCertificate.Items.Add(getSERIALNUMBER(c.Subject) + " - " + getC(c.Subject) + " - " + getL(c.Subject) + " - " + getCN(c.Subject));
                        // Reset to 0 on each addition, so the first listed certificate ends up
                        // selected.
                        cmbCertificate.SelectedIndex = 0;

                        // Overwritten for each listed certificate, so the last one decides the
                        // identity number that btnSign_Click checks and the signer name in the
                        // result file.
                        TELRATECUtilities.CERTIFICATE_TCNO = getSERIALNUMBER(c.Subject);
                        TELRATECUtilities.CERTIFICATE_SIGNERNAME = getCN(c.Subject);
                    }
                }

                aSmartCardManager.logout();
            }
            catch (Exception ex)
            {
                // Errors here are only logged; the user sees no message and the combos keep their
                // current state.
                TELRATECUtilities.Log("LoadCertificates ex:" + ex.ToString());
            }
        }

        /// <summary>
        /// Also serves as the ServicePointManager validation callback set in the parameterless
        /// constructor.
        /// </summary>
        public static bool SSLResult(object sender, System.Security.Cryptography.X509Certificates.X509Certificate c, System.Security.Cryptography.X509Certificates.X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == SslPolicyErrors.None;
        }

        /// <summary>
        /// Bulunan Cihazları cmbDevice ComboBox'una EkleyenMethod
        /// @ Return : Bulunan Cihaz Sayısı
        /// </summary>
        public int AddDevice_And_Return_Device_Count()
        {


            // With no readers, any progress window left from an earlier sign is closed before the
            // message and 0 is returned.
            string[] terminalList = SmartCardManager.GetTerminalList();
            if (terminalList.Length == 0)
            {
                if (InfoProgress != null)
                    InfoProgress.EndThread();
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_No_Device_Err", gLanguageCode), true);
                return 0;
            }
            foreach (string terminal in terminalList)
            {
                cmbDevice.Items.Add(terminal);
            }
            if (terminalList.Length != 0)
            {
                // Raises cmbDevice_SelectedIndexChanged, which loads certificates for the first
                // reader.
                cmbDevice.SelectedIndex = 0;
            }

            return terminalList.Length;
        }

        /// <summary>
        /// Joins pRelativePath to pBaseFolder and throws UnauthorizedAccessException unless the
        /// full result lies inside the base. With base "T", "a/b.pdf" passes, while "../x" or an
        /// absolute path elsewhere throws. The joined path is returned, not the full one, and an
        /// empty base counts as the current folder.
        /// </summary>
        private static string CombineInFolder(string pBaseFolder, string pRelativePath)
        {
            string combined = Path.Combine(pBaseFolder, pRelativePath);
            string baseFull = Path.GetFullPath(string.IsNullOrEmpty(pBaseFolder) ? "." : pBaseFolder);
            // The trailing separator stops a sibling folder such as "T2" from passing the prefix
            // test for base "T".
            if (!baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()))
                baseFull += Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(combined);
            // Compared without regard to case, as Windows paths are.
            if (!fullPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase))
                throw new UnauthorizedAccessException("Geçersiz dosya yolu: " + pRelativePath);
            return combined;
        }

        /// <summary>
        /// Returns the text after the first "CN=" up to the next comma or the end, so "CN=Test
        /// User, C=TR" gives "Test User". Without "CN=", the index becomes 2 and the text from the
        /// third character is returned.
        /// </summary>
        private string getCN(string dn)
        {
            int i;
            i = dn.IndexOf("CN=") + 3;
            int j = dn.IndexOf(",", i);
            if (j == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, j - i);

            return dn;
        }

        /// <summary>
        /// Same cut as getCN for the first "L="; "L=City, C=TR" gives "City".
        /// </summary>
        private string getL(string dn)
        {
            int i;
            i = dn.IndexOf("L=") + 2;
            int j = dn.IndexOf(",", i);
            if (j == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, j - i);

            return dn;
        }

        /// <summary>
        /// Same cut for the first "C="; a subject ending in "C=TR" gives "TR".
        /// </summary>
        private string getC(string dn)
        {
            int i;
            i = dn.IndexOf("C=") + 2;
            int j = dn.IndexOf(",", i);
            if (j == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, j - i);

            return dn;
        }

        /// <summary>
        /// 13 is the length of "SERIALNUMBER="; "SERIALNUMBER=123, CN=X" gives "123".
        /// </summary>
        private string getSERIALNUMBER(string dn)
        {
            int i;
            i = dn.IndexOf("SERIALNUMBER=") + 13;
            int j = dn.IndexOf(",", i);
            if (j == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, j - i);

            return dn;
        }

        private void btnClear_Click(object sender, EventArgs e)
        {
            txtPassword.Text = "";
        }

        /// <summary>
        /// The certificate selection is cleared first, so a failed reload leaves nothing selected,
        /// and the PIN is cleared because it belongs to the previous device.
        /// </summary>
        private void cmbDevice_SelectedIndexChanged(object sender, EventArgs e)
        {
            cmbCertificate.SelectedIndex = -1;
            LoadCertificates(cmbDevice.SelectedIndex, true);
            txtPassword.Text = "";
        }

        private void Set_Resources(string pLanguage)
        {
            Utilities.SetControlsResource(Controls, this, pLanguage);
        }


        #region Event Load

        /// <summary>
        /// Ini dosyasındaki ayarları okuyup, dil ayarına göre uygulamayı ayarlıyor.
        /// </summary>
        private void frmSignature_Load(object sender, EventArgs e)
        {
            // Load runs before the form is shown; Load_INI_Settings may open dialogs or end the
            // process from here.
            TopLevel = true;
            Load_INI_Settings(gArgs);
        }

        private void frmSignature_Shown(object sender, EventArgs e)
        {
            // Readers are listed only once the form is visible, after setup in Load has finished.
            Load_Devices();
        }

        #endregion

        private void pictureBox1_Click(object sender, EventArgs e)
        {
            // Clicking the reload image lists the readers and their certificates again.
            Load_Devices();
        }

        /// <summary>
        /// pSignFile dizinindeki p7s dosyasına, pContentFile dizinindeki dosyanın timestamp'ini oluşturur.
        /// </summary>
        /// <param name="pSignFile">SignedFile</param>
        /// <param name="pContentFile">ContentFile</param>
        public void addTimeStamp(string pSignFile, string pContentFile)
        {
            // Runs only when timestampURL is set. The signature file is replaced only when a
            // stamped result comes back; zError is not shown, and exceptions are only logged.
            byte[] signWithTS = null;
            string zError = "";
            try
            {
                TELRATECUtilities.Log("Zaman damgası ekleme işlemi başlatıldı.");
                if (TELRATECUtilities.timestampURL != "")
                {
                    // The content file is sent when both files exist; otherwise only the signature
                    // is sent, with null content.
                    if (File.Exists(pSignFile) && File.Exists(pContentFile))
                        gcbksigner.AddTimeStampAndConvertToESXLong(File.ReadAllBytes(pSignFile), File.ReadAllBytes(pContentFile), TELRATECUtilities.timestampURL, TELRATECUtilities.timestampUserName, TELRATECUtilities.timestampPassword, "SHA256", true, ref signWithTS, ref zError);
                    else
                        gcbksigner.AddTimeStampAndConvertToESXLong(File.ReadAllBytes(pSignFile), null, TELRATECUtilities.timestampURL, TELRATECUtilities.timestampUserName, TELRATECUtilities.timestampPassword, "SHA256", true, ref signWithTS, ref zError);

                    if (signWithTS != null)
                    {
                        File.WriteAllBytes(pSignFile, signWithTS);
                        TELRATECUtilities.Log("Zaman damgası alma işlemi başarılı");
                    }

                }
            }
            catch (Exception ex)
            {
                TELRATECUtilities.Log("Zaman damgası alma işleminde hata oluştu . addTimeStamp ex : " + ex?.ToString());
            }
        }



        private void button1_Click(object sender, EventArgs e)
        {
            // label1 is invisible and serves as the toggle state: "1" means the PIN is shown in
            // clear text, and any other text means it is masked.
            if (label1.Text != "1")
            {
                txtPassword.UseSystemPasswordChar = false;
                label1.Text = "1";
                return;
            }
            else
            {
                txtPassword.UseSystemPasswordChar = true;
                label1.Text = "";
                return;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Releases the designer container when disposing; base.Dispose then disposes the
            // form's controls.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

    }
}
