/*
 * Runs a smart-card e-signature session on a PIN-pad form. On load, the settings file is read and
 * the license, policy, trusted-root and store files are prepared, either decoded from Base64
 * values carried in a packaged zip or downloaded from configured URLs. Only after that are the two
 * signer objects built. Once the form is shown, card terminals and their certificates are listed.
 * Pressing sign checks the selection, expected identity and password, then signs each file.
 * Packaged files are time-stamped and re-zipped to a user-chosen path. Otherwise files are
 * downloaded, signed, uploaded and reported through a ".rst" result file next to the settings
 * file.
 */
using solviTra.ESignature.Properties;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;
using tr.gov.tubitak.uekae.esya.api.asn.x509;
using tr.gov.tubitak.uekae.esya.api.common.crypto;

namespace solviTra.ESignature
{
    public partial class frmSignature : Form
    {
        /// <summary>
        /// Certificates from the current device after the qualified or financial-seal filter in
        /// LoadCertificates; rebuilt on every device load.
        /// </summary>
        private List<X509Certificate2> certificates = null;
        /// <summary>
        /// CAdES signer built at the end of either policy setup method; it stays null if that
        /// method returns early on a missing setting. btnSign_Click and addTimeStamp both rely on
        /// it.
        /// </summary>
        TELRATECSigner gcbksigner = null;
        /// <summary>
        /// XAdES signer, used only for ".xml" files when the sign type is XAdES; it is built
        /// alongside gcbksigner.
        /// </summary>
        CBKXMLSigner gcbkxmlsigner = null;
        /// <summary>
        /// Display data kept in the same order as cmbCertificate items, because both are appended
        /// in the same loop pass.
        /// </summary>
        private List<CertificateContainer> listOfCertificates;
        /// <summary>
        /// Text of certval-policy_xml read from gStorePath, passed to the CAdES signer constructor.
        /// </summary>
        private string gPolicy = "";
        /// <summary>
        /// Text of xmlsignature-config.xml, passed to the XAdES signer constructor.
        /// </summary>
        private string gXmlPolicy = "";
        CultureInfo gCulture = new CultureInfo("tr-tR");
        /// <summary>
        /// Language code for resource lookups. It is replaced from the settings only after the
        /// policy setup finishes, so messages shown during setup use "1".
        /// </summary>
        string gLanguageCode = "1";
        public enum enLanguage
        {
            Türkçe = 1,
            English = 2
        }
        /// <summary>
        /// Command-line arguments kept from the constructor until frmSignature_Load hands them to
        /// Load_INI_Settings.
        /// </summary>
        string[] gArgs = null;
        /// <summary>
        /// Working folder for downloaded policy, root certificate and store files; set from the
        /// user home folder at the start of Load_INI_Settings.
        /// </summary>
        string gStorePath = "";
        /// <summary>
        /// Settings file path taken from args[0]; writeResultFile appends ".rst" to it. It is
        /// static, so it is shared by all instances of the form.
        /// </summary>
        private static String gParamFileName = "";
        /// <summary>
        /// Progress box created per sign attempt; AddDevice_And_Return_Device_Count only ends it
        /// when one exists.
        /// </summary>
        InfoBox InfoProgress = null;
        /// <summary>
        /// True when no arguments were given and files came through the zip dialog; this selects
        /// the packaged branch in btnSign_Click.
        /// </summary>
        bool gIsZip = false;
        public frmSignature()
        {
            InitializeComponent();
            // ServicePointManager settings are process-wide, so this callback and protocol choice
            // apply to every later HTTPS call, including the downloads. Only this parameterless
            // constructor installs them.
            System.Net.ServicePointManager.ServerCertificateValidationCallback =
                    new System.Net.Security.RemoteCertificateValidationCallback(SSLResult);
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault;
            // Puts keyboard focus on the password box so typed and keypad digits land there from
            // the start.
            ActiveControl = txtPassword;
            ActiveControl.Focus();
            gArgs = null;
        }

        public frmSignature(string[] pArgs)
        {
            InitializeComponent();        
            ActiveControl = txtPassword;
            ActiveControl.Focus();
            // A null or empty array makes Load_INI_Settings open the zip-file dialog instead of
            // reading a settings path.
            gArgs = pArgs;

        }

        /// <summary>
        /// Chooses between the packaged and the URL-driven setup, loads parameters, then applies
        /// localized control texts. Must run before Load_Devices, because the signers and policy it
        /// creates are needed for signing.
        /// </summary>
        private void Load_INI_Settings(string[] args)
        {
            gStorePath = TELRATECUtilities.getUserHomeFolder();

            // No arguments means packaged mode: the user picks a zip, and its settings file path
            // comes from TELRATECUtilities.PARAM_Ini_File_Path.
            if (args == null || args.Length == 0)
            {
                frmAddFile _frmAddFile = new frmAddFile();
                _frmAddFile.ShowDialog();
                // Cancel, Abort and Retry end the whole process through Environment.Exit. Any
                // other result falls through and continues setup.
                if (_frmAddFile.FileResult == DialogResult.Cancel)
                {
                    Utilities.ShowMessageInfoError(".zip dosyası yüklenirken hata oluştu.", false);
                    Environment.Exit(0);
                }
                else if (_frmAddFile.FileResult == DialogResult.Abort || _frmAddFile.FileResult == DialogResult.Retry)
                {
                    Utilities.ShowMessageInfoError("İşlem iptal edildi.", false);
                    Environment.Exit(0);
                }
                TELRATECUtilities.Log("ESignature ini file path: " + TELRATECUtilities.PARAM_Ini_File_Path);
                Utilities.parameterInit(false, TELRATECUtilities.PARAM_Ini_File_Path);
                CopyAndSetTubitakPolicyFiles();
                //Paketlenmiş
                gIsZip = true;
            }
            else
            {
                // args[0] is the settings file; later arguments are not read here.
                gParamFileName = args[0];
                TELRATECUtilities.Log("ESignature ini file path: " + gParamFileName);
                Utilities.parameterInit(false, gParamFileName);
                // In URL mode the settings hold real URLs, so the files are downloaded instead of
                // decoded.
                DownloadAndSetTubitakPolicyFiles();
            }
            gLanguageCode = TELRATECUtilities.PARAM_languageCode;
            Set_Resources(gLanguageCode);
        }
        /// <summary>
        /// Packaged-mode setup: each PARAM_urlN holds Base64 file content instead of a URL. Steps
        /// run in a fixed order. The first empty value shows an error and returns before later
        /// files are written and before the signers are created.
        /// </summary>
        private void CopyAndSetTubitakPolicyFiles()
        {
            //Lisans dosyası
            if (TELRATECUtilities.PARAM_url1.ToString().Trim() != string.Empty)
            {
                // The license is kept in memory on PARAM_Licence_XML instead of being written to
                // gStorePath.
                byte[] asByteArray1 = Convert.FromBase64String(TELRATECUtilities.PARAM_url1.ToString());
                TELRATECUtilities.PARAM_Licence_XML = asByteArray1;

                TELRATECUtilities.Log("lisans_xml GetURL : " + TELRATECUtilities.PARAM_url1);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Licence_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("lisans_xml indirmede hata oluştu.");
                return;
            }
            //Varsayılan politika
            if (TELRATECUtilities.PARAM_url2.ToString().Trim() != string.Empty)
            {
                Utilities.fileDownload_From_Base64(TELRATECUtilities.PARAM_url2.ToString(), Path.Combine(gStorePath, "certval-policy_xml"));
                TELRATECUtilities.Log("certval-policy_xml GetURL" + TELRATECUtilities.PARAM_url2);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("certval-policy_xml indirmede hata oluştu.");
                return;
            }

            //Kök Sertifika
            if (TELRATECUtilities.PARAM_url5.ToString().Trim() != string.Empty)
            {
                // The zip is written to gStorePath and, if it now exists, unpacked into the fixed
                // trusted-certificates folder that SetPolicy is pointed at below.
                string _rootCertificatesZipPath = Path.Combine(gStorePath, "RootCertificates.zip");
                bool isUnziped = false;
                Utilities.fileDownload_From_Base64(TELRATECUtilities.PARAM_url5.ToString().Trim(), Path.Combine(gStorePath, "RootCertificates.zip"));
                if (File.Exists(_rootCertificatesZipPath))
                    TELRATECUtilities.Unzip(_rootCertificatesZipPath, "C:\\IxtaRel\\TrustedCertificates", ref isUnziped);
                TELRATECUtilities.Log("RootCertificates GetURL " + _rootCertificatesZipPath);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_RootCertificates_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("RootCertificates indirmede hata oluştu.");
                return;
            }
            //SertifikaDeposu.svt
            if (TELRATECUtilities.PARAM_url6.ToString().Trim() != string.Empty)
            {
                // PARAM_Sd_Txt_File_Name acts as a marker. The store is written only when the
                // marker is absent, and then an empty marker is created, so later runs keep the
                // existing store.
                if (!File.Exists(Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name)))
                {
                    Utilities.fileDownload_From_Base64(TELRATECUtilities.PARAM_url6.ToString(), Path.Combine(gStorePath, "SertifikaDeposu.svt"));
                    TELRATECUtilities.Log("SertifikaDeposu.svt GetURL" + TELRATECUtilities.PARAM_url6);
                    string UserTxtPath = Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name);
                    if (!File.Exists(UserTxtPath))
                        File.WriteAllText(UserTxtPath, "");
                }
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_SertifikaDeposu_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("SertifikaDeposu.svt indirmede hata oluştu.");
                return;
            }
            //XADEs Politikası
            if (TELRATECUtilities.PARAM_url7.ToString().Trim() != string.Empty)
            {
                // Unlike the steps above, this value is passed to fileDownload, not
                // fileDownload_From_Base64.
                Utilities.fileDownload(TELRATECUtilities.PARAM_url7.ToString(), Path.Combine(gStorePath, "xmlsignature-config.xml"));
                TELRATECUtilities.Log("xmlsignature-config_xml GetURL" + TELRATECUtilities.PARAM_url7);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("xmlsignature-config_xml indirmede hata oluştu.");
                return;
            }
            // Both policy texts are read back from disk, so the earlier writes must have
            // succeeded, or ReadAllText throws.
            gPolicy = File.ReadAllText(Path.Combine(gStorePath, "certval-policy_xml"));
            gXmlPolicy = File.ReadAllText(Path.Combine(gStorePath, "xmlsignature-config.xml"));
            // Both signers take the license folder under the program folder, the digest list
            // "SHA1,MD5", the policy text and the tr-TR culture.
            gcbksigner = new TELRATECSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gPolicy, gCulture);
            gcbkxmlsigner = new CBKXMLSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gXmlPolicy, gCulture);
            TELRATECSigner.SetPolicy(false, "C:\\IxtaRel\\TrustedCertificates\\");
        }
        /// <summary>
        /// URL-mode setup: downloads license, validation policy, root certificates, certificate
        /// store and XAdES policy in that order, then builds the signers. Each empty URL shows an
        /// error and returns, leaving the signers unbuilt. Also sets the disclaimer label, with
        /// each "&lt;br&gt;&lt;br&gt;" turned into a line break.
        /// </summary>
        private void DownloadAndSetTubitakPolicyFiles()
        {
            //Açıklama URL
            lbldisclaimerMesaji.Text = TELRATECUtilities.PARAM_DisclaimerMesaji.Replace("<br><br>", Environment.NewLine);
            // The license folder is created on demand, because the download below writes into it.
            string policyFilePath = Path.Combine(Application.StartupPath, "license");
            if (!Directory.Exists(policyFilePath))
            {
                Directory.CreateDirectory(policyFilePath);
            }
            //Lisans dosyası
            if (TELRATECUtilities.PARAM_url1.ToString().Trim() != string.Empty)
            {
                Utilities.fileDownload(TELRATECUtilities.PARAM_url1.ToString(), Path.Combine(policyFilePath, "license_xml"));
                TELRATECUtilities.Log("lisans_xml GetURL : " + TELRATECUtilities.PARAM_url1);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Licence_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("lisans_xml indirmede hata oluştu.");
                return;
            }
            //Varsayılan politika
            if (TELRATECUtilities.PARAM_url2.ToString().Trim() != string.Empty)
            {
                Utilities.fileDownload(TELRATECUtilities.PARAM_url2.ToString(), Path.Combine(gStorePath, "certval-policy_xml"));
                TELRATECUtilities.Log("certval-policy_xml GetURL" + TELRATECUtilities.PARAM_url2);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("certval-policy_xml indirmede hata oluştu.");
                return;
            }
            //Kök Sertifika
            if (TELRATECUtilities.PARAM_url5.ToString().Trim() != string.Empty && TELRATECUtilities.PARAM_url5.Contains("MD5"))
            {
                // Everything from "MD5" to the end is taken as the hash, so the MD5 parameter must
                // come last. Example: "X&MD5=ABC" gives the hash "ABC", and the next line strips
                // "&MD5=ABC" to leave the URL "X".
                string _rootCertificateMD5Value = TELRATECUtilities.PARAM_url5.ToString().Substring(TELRATECUtilities.PARAM_url5.ToString().IndexOf("MD5")).Replace("MD5=", "");
                string _rootCertificateURL = TELRATECUtilities.PARAM_url5.ToString().Replace("&MD5=" + _rootCertificateMD5Value, "");
                bool _isDownloadRootCertificates = false;
                string _rootCertificatesZipPath = Path.Combine(gStorePath, "RootCertificates.zip");
                // A download is needed only when the cached zip is missing or its local MD5 string
                // differs from the expected one. The comparison is an exact, case-sensitive string
                // match.
                if (File.Exists(_rootCertificatesZipPath))
                {
                    string _localRootCertificateMD5Value = TELRATECUtilities.GetMD5Hash(_rootCertificatesZipPath);
                    if (_localRootCertificateMD5Value != _rootCertificateMD5Value)
                        _isDownloadRootCertificates = true;
                }
                else
                    _isDownloadRootCertificates = true;
                if (_isDownloadRootCertificates)
                {

                    // The fresh zip is unpacked over the trusted-certificates folder only when it
                    // was downloaded; an unchanged cached zip is not unpacked again.
                    Utilities.fileDownload(_rootCertificateURL, Path.Combine(gStorePath, "RootCertificates.zip"));
                    bool isUnziped = false;
                    if (File.Exists(_rootCertificatesZipPath))
                        TELRATECUtilities.Unzip(_rootCertificatesZipPath, "C:\\IxtaRel\\TrustedCertificates", ref isUnziped);
                    TELRATECUtilities.Log("RootCertificates GetURL " + _rootCertificateURL);
                }
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("RootCertificates indirmede hata oluştu.");
                return;
            }
            //SertifikaDeposu.svt
            if (TELRATECUtilities.PARAM_url6.ToString().Trim() != string.Empty)
            {
                // Same marker rule as in packaged mode: the store is downloaded only once per user
                // folder.
                if (!File.Exists(Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name)))
                {
                    Utilities.fileDownload(TELRATECUtilities.PARAM_url6.ToString(), Path.Combine(gStorePath, "SertifikaDeposu.svt"));
                    TELRATECUtilities.Log("SertifikaDeposu.svt GetURL" + TELRATECUtilities.PARAM_url6);
                    string UserTxtPath = Path.Combine(gStorePath, TELRATECUtilities.PARAM_Sd_Txt_File_Name);
                    if (!File.Exists(UserTxtPath))
                        File.WriteAllText(UserTxtPath, "");
                }
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_SertifikaDeposu_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("SertifikaDeposu.svt indirmede hata oluştu.");
                return;
            }
            //XADEs Politikası
            if (TELRATECUtilities.PARAM_url7.ToString().Trim() != string.Empty)
            {
                Utilities.fileDownload(TELRATECUtilities.PARAM_url7.ToString(), Path.Combine(gStorePath, "xmlsignature-config.xml"));
                TELRATECUtilities.Log("xmlsignature-config_xml GetURL" + TELRATECUtilities.PARAM_url7);
            }
            else
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Cerval_Policy_File_Download_Err", gLanguageCode), false);
                TELRATECUtilities.Log("xmlsignature-config_xml indirmede hata oluştu.");
                return;
            }
            gPolicy = File.ReadAllText(Path.Combine(gStorePath, "certval-policy_xml"));
            gXmlPolicy = File.ReadAllText(Path.Combine(gStorePath, "xmlsignature-config.xml"));
            gcbksigner = new TELRATECSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gPolicy, gCulture);
            gcbkxmlsigner = new CBKXMLSigner(Path.Combine(Application.StartupPath, "license"), "SHA1,MD5", gXmlPolicy, gCulture);
            TELRATECSigner.SetPolicy(false, "C:\\IxtaRel\\TrustedCertificates\\");
        }
        /// <summary>
        /// Refills the terminal list and loads certificates of the first terminal. It runs when the
        /// form is first shown and again from the reload icon.
        /// </summary>
        private void Load_Devices()
        {
            cmbDevice.Items.Clear();
            // This call selects index 0 when terminals exist. That raises
            // cmbDevice_SelectedIndexChanged, which already loads certificates with pChangeDevice
            // true before the call on the next line.
            int count = AddDevice_And_Return_Device_Count();

            if (count > 0)
            {
                LoadCertificates(0, false);

            }
        }

        /// <summary>
        /// Shared handler of the ten digit buttons. Focus goes back to the password box first, so
        /// SendKeys types the button text there as if it came from the keyboard.
        /// </summary>
        private void Button_Click(object sender, EventArgs e)
        {
            Button btn = (Button)sender;

            ActiveControl = txtPassword;
            ActiveControl.Focus();
            SendKeys.Send(btn.Text);
        }
        private void txtPassword_Enter(object sender, EventArgs e)
        {
            ActiveControl = (TextBox)sender;
        }

        private void txtPassword_KeyPress(object sender, KeyPressEventArgs e)
        {
        }
        /// <summary>
        /// Sign flow. It validates the selection, the expected identity and the password, and
        /// unlocks the card once through SignerControl. It then takes the packaged or the
        /// download/upload branch. Any exception is logged, the progress box is ended, and a
        /// failure result file is written.
        /// </summary>
        private void btnSign_Click(object sender, EventArgs e)
        {
            // The progress box is created before validation, but it is only started inside the try
            // block.
            InfoProgress = new InfoBox("İmza ");
            if (cmbCertificate.SelectedIndex == -1)
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Select_Certificate", gLanguageCode), false);
                return;
            }
            // An expected identity number of "" or "-" disables the check. Otherwise it must equal
            // CERTIFICATE_TCNO, which LoadCertificates sets from the SERIALNUMBER of the
            // certificate subject.
            if (TELRATECUtilities.PARAM_beklenenTCKN != "" && TELRATECUtilities.PARAM_beklenenTCKN != "-")//initten gelen TCKN boş değilse
            {
                if (TELRATECUtilities.PARAM_beklenenTCKN != TELRATECUtilities.CERTIFICATE_TCNO)
                {
                    Utilities.ShowMessageInfoError("E-İmza token'ındaki T.C. Kimlik Numarası gönderilen kullanıcı ile aynı değil. İmzalama işlemini gerçekleştiremezsiniz. ", false);
                    return;
                }
            }
            if (txtPassword.Text == "")
            {
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_Enter_Password", gLanguageCode), true);
                return;
            }
            try
            {
              
                InfoProgress.StartThread();
                TELRATECUtilities.Log("StartThread");
                InfoProgress.ChangeText("İmzalama başlıyor.");
                string resultMsg = "";
                ECertificate certificate = null;
                BaseSigner baseSigner = null;
                TELRATECUtilities.Log("1");
                // Opens the selected terminal with the password and returns the certificate and
                // signer used later for XAdES signing. On failure, the message in resultMsg is
                // shown and the password is cleared.
                bool _isOkay = gcbksigner.SignerControl(txtPassword.Text, cmbDevice.SelectedIndex, ref certificate, ref baseSigner, ref resultMsg);
                TELRATECUtilities.Log("2");
                if (!_isOkay)
                {
                    txtPassword.Text = "";
                    Utilities.ShowMessageInfoError(resultMsg, false);
                    InfoProgress.EndThread();
                    return;
                }
                if (gIsZip) //Paketlenmiş 
                {
                    // Packaged branch: each PARAM_fileDownloadURL entry is a local path, read
                    // directly with no download. The entry count is only used in the progress
                    // text, for example "2/5".
                    for (int azi = 0; azi < TELRATECUtilities.PARAM_fileDownloadURL.Length; azi++) //İndirilen p7s dosyaları timestamp eklemek için tekrardan ESXL ye çevrilir.
                    {
                        string filePath = TELRATECUtilities.PARAM_fileDownloadURL[azi];
                        int timestampFileCount = TELRATECUtilities.PARAM_fileDownloadURL.Length;
                        TELRATECUtilities.Log("İmzlanacak dosya path : " + filePath);
                        bool isRE_CAdES_BES = false;
                        // Files already ending in ".p7s" are read the same way as others. The flag
                        // only keeps the output name unchanged instead of appending ".p7s".
                        if (filePath.EndsWith(".p7s"))//Konfigürasyonda olsun yada olmasın eğer TEMP_FOLDER altındaki dosya path p7s uzantılı ise bir daha  p7s imzalanmaz.
                            isRE_CAdES_BES = true;
                        byte[] datasigned = null;
                        if (isRE_CAdES_BES)
                        {
                            datasigned = File.ReadAllBytes(filePath);
                            TELRATECUtilities.Log("data_to_sign count : " + datasigned.Count().ToString());
                        }
                        else
                        {
                            datasigned = File.ReadAllBytes(filePath);
                        }
                        InfoProgress.ChangeText("Dosyalar imzalanıyor." + (azi + 1).ToString() + "/" + timestampFileCount.ToString());
                        TELRATECUtilities.Log("Dosyalar imzalanıyor. İmzalanan dosya : " + filePath);
                        string sResultMessage = "";
                        byte[] SignedByte = gcbksigner.Sign(datasigned, txtPassword.Text, cmbDevice.SelectedIndex, filePath, ref sResultMessage);

                        // A non-empty message means the signature failed. The source file is
                        // deleted and the whole batch stops; earlier files keep their signatures.
                        if (!string.IsNullOrEmpty(sResultMessage))
                        {
                            InfoProgress.EndThread();
                            Utilities.ShowMessageInfoError(sResultMessage, false);
                            if (Utilities.File_Exists(filePath))
                            {
                                Utilities.Delete_File(filePath);
                            }
                            return;
                        }
                        // Example: "a.pdf" is saved as "a.pdf.p7s" and time-stamped with "a.pdf"
                        // as content. For "b.pdf.p7s" the signature overwrites the input, and
                        // "b.pdf" is passed as content, even if that file is absent.
                        if (!isRE_CAdES_BES)
                            filePath += ".p7s";
                        TELRATECUtilities.writeFile(SignedByte, filePath);
                        addTimeStamp(filePath, filePath.Replace(".p7s", ""));
                    }
                    txtPassword.Text = "";
                    InfoProgress.EndThread();
                    Utilities.ShowMessageInfoError("İmza işleminiz başarılı bir şekilde tamamlanmıştır. Lütfen dosyayı kaydedeceğiniz yolu belirleyiniz. ", true);
                    // The zip is built from the folder of the first file, so all packaged files
                    // are expected to share that folder. The folder is deleted only after the zip
                    // was saved without error.
                    string folderPath = Path.GetDirectoryName(TELRATECUtilities.PARAM_fileDownloadURL[0]);
                    bool isZipSaved = ZipFileSave(folderPath);

                    if (isZipSaved && Directory.Exists(folderPath))
                        Directory.Delete(folderPath, true);

                    this.Close();
                    return;
                }
                else //Paketlenmemiş
                {
                    // Open read streams of the signed files, sent together in one upload after all
                    // files are signed.
                    List<FileStream> dataItems = new List<FileStream>();
                    // Overwritten per file, so the result file reports the time of the last
                    // signature.
                    string singedTime = "";
                    for (int i = 0; i < TELRATECUtilities.PARAM_fileDownloadURL.Length; i++)
                    {
                        TELRATECUtilities.Log("3");
                        string sFileName = Guid.NewGuid().ToString().Replace("-", "");
                        string tempFilePath = "";
                        // PARAM_IS_ALREADY_SIGNED, PARAM_SOLVERAID and PARAM_fileDownloadURL are
                        // read by the same index, so they must be parallel arrays of at least this
                        // length. Already-signed files in detached mode are downloaded under a
                        // ".p7s" name, for example "r.pdf.p7s", so signing can add to the existing
                        // signature.
                        if (TELRATECUtilities.PARAM_IS_ALREADY_SIGNED[i] == "1" && TELRATECUtilities.GetSignMode(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_DETACHED))
                        {
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml")
                                tempFilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".p7s");
                            else
                                tempFilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");
                        }
                        else
                        {
                            // An XML file under the XAdES sign type keeps its own name; any other
                            // file gets ".pdf" appended, even if its name already has an
                            // extension.
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                                tempFilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i]);
                            else
                                tempFilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf");
                        }
                        InfoProgress.ChangeText("Dosyalar indiriliyor.");
                        int ss = Utilities.fileDownload(TELRATECUtilities.PARAM_fileDownloadURL[i], tempFilePath);
                        TELRATECUtilities.Log("Dosya indirildi. Path : " + tempFilePath);
                        TELRATECUtilities.Log("TELRATECUtilities.TEMP_FOLDER : " + tempFilePath);
                        byte[] datasigned = null;
                        datasigned = System.IO.File.ReadAllBytes(tempFilePath);
                        InfoProgress.ChangeText("Dosyalar imzalanıyor.");
                        TELRATECUtilities.Log("Dosyalar imzalanıyor.");
                        string resultMsg_A = "";
                        byte[] SignedByte = null;
                        // The XAdES path reuses the certificate and signer unlocked by
                        // SignerControl and does not set resultMsg_A. The check below therefore
                        // only catches CAdES failures.
                        if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                            SignedByte = gcbkxmlsigner.Sign(certificate, baseSigner, tempFilePath, datasigned);
                        else
                            SignedByte = gcbksigner.Sign(datasigned, txtPassword.Text, cmbDevice.SelectedIndex, tempFilePath, ref resultMsg_A);

                        singedTime = DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss");

                        if (!string.IsNullOrEmpty(resultMsg_A))
                        {
                            InfoProgress.EndThread();
                            Utilities.ShowMessageInfoError(resultMsg_A, false);
                            if (Utilities.File_Exists(tempFilePath))
                            {
                                Utilities.Delete_File(tempFilePath);
                            }
                            return;
                        }
                        string signedTempFilePath = "";
                        TELRATECUtilities.Log("Temp p7s path1 : " + TELRATECUtilities.PARAM_SOLVERAID[i]);
                        // Example: "docs/r.xml" under XAdES is written as
                        // TEMP_FOLDER/docs/r.xml_sig.xml, while "r" otherwise becomes "r.pdf.p7s".
                        // For an already-signed detached PDF this is the same path as the
                        // download, so the download is overwritten.
                        if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                            signedTempFilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, Path.Combine(Path.GetDirectoryName(TELRATECUtilities.PARAM_SOLVERAID[i]), Path.GetFileNameWithoutExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) + ".xml_sig.xml"));
                        else
                            signedTempFilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");
                        TELRATECUtilities.Log("Temp p7s path : " + signedTempFilePath);
                        TELRATECUtilities.writeFile(SignedByte, signedTempFilePath);
                        dataItems.Add(new FileStream(signedTempFilePath, FileMode.Open, FileAccess.Read));
                    }
                    txtPassword.Text = "";
                    TELRATECUtilities.Log("Dosyalar imzalandı.");
                    InfoProgress.ChangeText("Dosyalar gönderiliyor.");
                    TELRATECUtilities.Log("Dosyalar gönderiliyor.");
                    // All signed files go to PARAM_fileUploadURL in one call, after the password
                    // box has been cleared.
                    TELRATECUtilities.uploadFiles(new Uri(TELRATECUtilities.PARAM_fileUploadURL), dataItems);
                    TELRATECUtilities.Log("Dosyalar gönderildi.");
                    InfoProgress.EndThread();
                    TELRATECUtilities.Log("EndThread2");
                    // Recomputes the same download and signature paths as the signing loop and
                    // deletes both temporary files for each entry. It iterates over
                    // PARAM_SOLVERAID, so that array must not be longer than the others.
                    for (int i = 0; i < TELRATECUtilities.PARAM_SOLVERAID.Length; i++)
                    {
                        string filePath = "";
                        if (TELRATECUtilities.PARAM_IS_ALREADY_SIGNED[i] == "1" && TELRATECUtilities.GetSignMode(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_DETACHED))
                        {
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml")
                                filePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".p7s");
                            else
                                filePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");
                        }
                        else
                        {
                            if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                                filePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i]);
                            else
                                filePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf");
                        }
                        string SignedfilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s");
                        if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml" && TELRATECUtilities.GetSignType(string.Empty).Equals(TELRATECUtilities.SIGN_TYPE_XADES))
                            SignedfilePath = Path.Combine(TELRATECUtilities.TEMP_FOLDER, Path.Combine(Path.GetDirectoryName(TELRATECUtilities.PARAM_SOLVERAID[i]), Path.GetFileNameWithoutExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) + ".xml_sig.xml"));
                        if (Utilities.File_Exists(filePath))
                        {
                            Utilities.Delete_File(filePath);
                        }
                        if (Utilities.File_Exists(SignedfilePath))
                        {
                            Utilities.Delete_File(SignedfilePath);
                        }
                    }
                    // Success result. DATA carries the signer name and time joined by "@:@", for
                    // example "SignerName#NAME@:@SignDate#01.02.2024 10:00:00".
                    writeResultFile(true, TELRATECUtilities.CERTIFICATE_SIGNERNAME, "SignerName#" + TELRATECUtilities.CERTIFICATE_SIGNERNAME + "@:@SignDate#" + singedTime);
                    this.Close();
                }
            }
            catch (Exception exp)
            {
                TELRATECUtilities.Log("İmza işleminde hata oluştu. ex: " + exp.ToString());
                InfoProgress.EndThread();
                writeResultFile(false, TELRATECUtilities.CERTIFICATE_SIGNERNAME, "SignerName#" + TELRATECUtilities.CERTIFICATE_SIGNERNAME);
                TELRATECUtilities.Log("EndThread3");
            }
        }

        /// <summary>
        /// Zips the top-level files of pDirectoryPath into a path picked in a save dialog,
        /// suggesting "&lt;folder&gt;_Signed.zip". Returns false on cancel or when zipping reports
        /// an error text. A missing folder returns true without asking and writes nothing.
        /// </summary>
        private bool ZipFileSave(string pDirectoryPath)
        {
            List<string> files = new List<string>();
            string err = "";
            if (Directory.Exists(pDirectoryPath))
            {
                foreach (string file in Directory.GetFiles(pDirectoryPath))
                {
                    files.Add(file);
                }
                    
                SaveFileDialog sfd = new SaveFileDialog();
                sfd.FileName = Path.GetFileName(pDirectoryPath) + "_Signed.zip";
                if (sfd.ShowDialog() != DialogResult.OK)
                    return false;
                // Compression level 6 and no password are passed. Any non-empty err marks failure
                // and is shown to the user.
                TELRATECUtilities.Zip_Files(files, sfd.FileName, ref err, 6, false, "");
                if (err == "")
                    Utilities.ShowMessageInfoError(sfd.FileName + " yoluna başarılı bir şekilde kaydedilmiştir.", true);
                else 
                    Utilities.ShowMessageInfoError(".Zip dosyası oluşturulurken hata oluştu. " + err, false);
            }
            return err == "";
        }
        /// <summary>
        /// Writes three CRLF lines next to the settings file: "RES=1" or "RES=0", then "CERT=" and
        /// "DATA=" with the given texts. For settings "job.ini" the file is "job.ini.rst". Any
        /// earlier file of that name is overwritten.
        /// </summary>
        private void writeResultFile(bool pIsSuccess, string pCertificateInfo, string pLogData)
        {
            string resultFileName = gParamFileName + ".rst";
            TELRATECUtilities.Log("resultFileName : " + resultFileName);
            string data = "";
            if (pIsSuccess)
                data += "RES=1\r\n";
            else
                data += "RES=0\r\n";
            data += "CERT=" + pCertificateInfo + "\r\n";
            data += "DATA=" + pLogData + "\r\n";
            File.WriteAllText(resultFileName, data);
        }
        /// <summary>
        /// Reads all certificates from the terminal at pindex, keeps qualified or financial-seal
        /// ones, and fills cmbCertificate. It then logs out of the card. Exceptions are only
        /// logged, so the lists may stay as they were.
        /// </summary>
        private void LoadCertificates(int pindex, bool pChangeDevice)
        {
            try
            {
                SmartCardManager scm = SmartCardManager.getInstance(pindex, pChangeDevice);

                List<byte[]> _certs = scm.GetAllCerts();

                // Only the trimmed, case-insensitive value "false" selects qualified certificates;
                // any other value selects financial-seal certificates.
                if (TELRATECUtilities.PARAM_ISFINANCIALSEAL.Trim().ToLower() == "false")
                    certificates = SmartCardManager.GetQualifiedCertificates(_certs);
                else
                    certificates = SmartCardManager.GetFinancialSealCertificates(_certs);
                // With no matching certificate the user is told, the session is logged out, and
                // the combo keeps its previous items.
                if (!(certificates.Count > 0))
                {
                    Utilities.ShowMessageInfoError("Sertifika yüklenirken sorunla karşılaşıldı. E-İmza için gerekli yüklemelerin yapıldığını kontrol ediniz.", true);
                    TELRATECUtilities.Log("LoadCertificates : Sertifika yüklenirken hata oluştu.");
                    scm.logout();
                    return;
                }
                listOfCertificates = new List<CertificateContainer>();
                cmbCertificate.Items.Clear();
                foreach (X509Certificate2 _cert in certificates)
                {
                    string _a = getCN(_cert.Issuer);
                    // Certificates whose issuer yields an empty CN are skipped and appear in
                    // neither list.
                    if (!string.IsNullOrEmpty(_a))
                    {
                        CertificateContainer _certificateContainer = new CertificateContainer();
                        _certificateContainer.NameSurname = getCN(_cert.Subject);
                        _certificateContainer.Authority = _a;
                        _certificateContainer.ValidTo = _cert.GetExpirationDateString();
                        _certificateContainer.CertBytes = _cert.Export(X509ContentType.Cert);
                        listOfCertificates.Add(_certificateContainer);
                        // Item text is "SERIALNUMBER - C - L - CN" taken from the subject, for
                        // example "123 - TR - CITY - NAME".
                        cmbCertificate.Items.Add(getSERIALNUMBER(_cert.Subject) + " - " + getC(_cert.Subject) + " - " + getL(_cert.Subject) + " - " + getCN(_cert.Subject));
                        cmbCertificate.SelectedIndex = 0;
                        // These shared values are overwritten on each pass, so after the loop they
                        // hold the last added certificate. btnSign_Click and writeResultFile read
                        // them.
                        TELRATECUtilities.CERTIFICATE_TCNO = getSERIALNUMBER(_cert.Subject);
                        TELRATECUtilities.CERTIFICATE_SIGNERNAME = getCN(_cert.Subject);
                    }
                }
                scm.logout();
            }
            catch (Exception ex)
            {
                TELRATECUtilities.Log("LoadCertificates ex:" + ex.ToString());
            }
        }
        /// <summary>
        /// Accepts a server certificate only when the platform reports no SSL policy errors at all.
        /// </summary>
        public static bool SSLResult(object sender, X509Certificate c, X509Chain chain, System.Net.Security.SslPolicyErrors sslPolicyErrors)
        {
            return sslPolicyErrors == System.Net.Security.SslPolicyErrors.None;
        }

        /// <summary>
        /// Adds every reader name to cmbDevice, selects the first one and returns the count. With
        /// no reader it ends any running progress box, shows a message and returns 0 without
        /// touching the list.
        /// </summary>
        public int AddDevice_And_Return_Device_Count()
        {

            string[] list = SmartCardManager.GetTerminalList();
            if (list.Length == 0)
            {
                if (InfoProgress != null)
                    InfoProgress.EndThread();
                Utilities.ShowMessageInfoError(Utilities.GetResourceValueByLanguage("MSG_No_Device_Err", gLanguageCode), true);
                return 0;
            }
            foreach (string lst in list)
            {
                cmbDevice.Items.Add(lst);
            }
            if (list.Length != 0)
            {
            
                    cmbDevice.SelectedIndex = 0;               


            }
            return list.Length;
        }

        /// <summary>
        /// Returns the text after the first "CN=" up to the next comma, or to the end. Example:
        /// "CN=NAME, C=TR" gives "NAME". The value starts right after "=", so no leading space is
        /// kept.
        /// </summary>
        private string getCN(string dn)
        {

            int i = dn.IndexOf("CN=") + 3;
            int end = dn.IndexOf(",", i);
            if (end == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, end - i);

            return dn;

        }

        /// <summary>
        /// Same scan as getCN for the first "L=" in the name.
        /// </summary>
        private string getL(string dn)
        {

            int i = dn.IndexOf("L=") + 2;
            int end = dn.IndexOf(",", i);
            if (end == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, end - i);

            return dn;

        }
        /// <summary>
        /// Same scan for the first "C=". The text "CN=" does not contain it, so a CN earlier in the
        /// name is not picked up by mistake.
        /// </summary>
        private string getC(string dn)
        {

            int i = dn.IndexOf("C=") + 2;
            int end = dn.IndexOf(",", i);
            if (end == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, end - i);

            return dn;

        }
        //SERIALNUMBER
        private string getSERIALNUMBER(string dn)
        {

            // Skips the 13 characters of "SERIALNUMBER=". The result is what btnSign_Click
            // compares with the expected identity number.
            int i = dn.IndexOf("SERIALNUMBER=") + 13;
            int end = dn.IndexOf(",", i);
            if (end == -1)
                dn = dn.Substring(i);
            else
                dn = dn.Substring(i, end - i);

            return dn;

        }
        private void btnClear_Click(object sender, EventArgs e)
        {
            txtPassword.Text = "";
        }

        /// <summary>
        /// A new terminal invalidates the current certificate and password. The selection is
        /// cleared before reloading, and the password is cleared after.
        /// </summary>
        private void cmbDevice_SelectedIndexChanged(object sender, EventArgs e)
        {
            cmbCertificate.SelectedIndex = -1;
            LoadCertificates(cmbDevice.SelectedIndex, true);
            txtPassword.Text = "";
        }


        private void Set_Resources(string pLanguage)
        {
            // Applies texts for pLanguage to every control through the shared resource helper.
            Utilities.SetControlsResource(this.Controls, this, pLanguage);
        }

        private void frmSignature_Load(object sender, EventArgs e)
        {
            // Setup runs in Load, before the form is visible; device loading waits for Shown, so
            // any dialogs from setup appear first.
            this.TopLevel = true;
            Load_INI_Settings(gArgs);
        }

        private void frmSignature_Shown(object sender, EventArgs e)
        {


            Load_Devices();
        }

        private void pictureBox1_Click(object sender, EventArgs e)
        {
            Load_Devices();
        }

        /// <summary>
        /// Time-stamps a CAdES signature file in place and converts it to ES-XL using SHA256, when
        /// a timestamp URL is configured. The content file is passed only if both files exist,
        /// otherwise null. A null result leaves the file unchanged. Exceptions are logged and not
        /// rethrown, so signing continues.
        /// </summary>
        public void addTimeStamp(string pSignFile, string pContentFile)
        {
            byte[] result = null;
            string errResult = "";
            try
            {
                TELRATECUtilities.Log("Zaman damgası ekleme işlemi başlatıldı.");
                if (TELRATECUtilities.timestampURL != "")
                {

                    if (File.Exists(pSignFile) && File.Exists(pContentFile))
                        gcbksigner.AddTimeStampAndConvertToESXLong(File.ReadAllBytes(pSignFile), File.ReadAllBytes(pContentFile), TELRATECUtilities.timestampURL, TELRATECUtilities.timestampUserName, TELRATECUtilities.timestampPassword, "SHA256", true, ref result, ref errResult);
                    else
                        gcbksigner.AddTimeStampAndConvertToESXLong(File.ReadAllBytes(pSignFile), null, TELRATECUtilities.timestampURL, TELRATECUtilities.timestampUserName, TELRATECUtilities.timestampPassword, "SHA256", true, ref result, ref errResult);

                    if (result != null)
                    {

                        string filePath = pSignFile;
                        File.WriteAllBytes(filePath, result);
                        TELRATECUtilities.Log("Zaman damgası alma işlemi başarılı");
                    }
                }
            }
            catch (Exception ex)
            {
                TELRATECUtilities.Log("Zaman damgası alma işleminde hata oluştu . addTimeStamp ex : " + ex?.ToString());
            }
        }
        /// <summary>
        /// Toggles whether the password is shown. The hidden label1 holds the state: "1" means the
        /// plain text is visible.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            if(label1.Text != "1")
            {
                txtPassword.UseSystemPasswordChar = false;
                label1.Text = "1";
            }
            else
            {
                txtPassword.UseSystemPasswordChar = true;
                label1.Text = "";
            }
           
        }

        /// <summary>
        /// Per-certificate display data; CertBytes is the DER export of the certificate.
        /// </summary>
        private class CertificateContainer
        {
            public string NameSurname { get; set; }
            public string Authority { get; set; }
            public string ValidTo { get; set; }
            public byte[] CertBytes { get; set; }
        }
    }
}
