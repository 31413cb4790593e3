using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Windows.Forms;

namespace solviTra.ESignature
{
    /// <summary>
    /// Parametre dosyası, mesajlar, dil kaynakları ve dosya indirme yardımcıları
    /// </summary>
    public class Utilities
    {
        /// <summary>
        /// Dil kaynakları: anahtar → { Türkçe (1), English (2) }. Kontrol adları da anahtardır (SetControlsResource).
        /// </summary>
        private static readonly Dictionary<string, string[]> gResources = new Dictionary<string, string[]>
        {
            { "MSG_Licence_File_Download_Err", new[] { "Lisans dosyası indirilirken hata oluştu.", "An error occurred while downloading the licence file." } },
            { "MSG_Cerval_Policy_File_Download_Err", new[] { "Politika dosyası indirilirken hata oluştu.", "An error occurred while downloading the policy file." } },
            { "MSG_RootCertificates_File_Download_Err", new[] { "Kök sertifikalar indirilirken hata oluştu.", "An error occurred while downloading the root certificates." } },
            { "MSG_SertifikaDeposu_File_Download_Err", new[] { "Sertifika deposu indirilirken hata oluştu.", "An error occurred while downloading the certificate store." } },
            { "MSG_Select_Certificate", new[] { "Lütfen bir sertifika seçiniz.", "Please select a certificate." } },
            { "MSG_Enter_Password", new[] { "Lütfen PIN giriniz.", "Please enter your PIN." } },
            { "MSG_No_Device_Err", new[] { "Takılı e-imza cihazı bulunamadı.", "No e-signature device found." } },
            { "lblDevice", new[] { "Cihaz Bilgisi", "Device" } },
            { "lblCertificate", new[] { "Sertifika", "Certificate" } },
            { "btnClear", new[] { "Temizle", "Clear" } },
            { "btnSign", new[] { "İmzala", "Sign" } },
        };

        /// <summary>
        /// Ini parametre dosyasını okuyup TELRATECUtilities.PARAM_* alanlarını doldurur. Çok değerli alanlar "@:@" ile ayrılır.
        /// pIsEncrypted: program her zaman false verir; dosya düz metindir.
        /// </summary>
        public static void parameterInit(bool pIsEncrypted, string pIniFilePath)
        {
            TELRATEC.CBKINIParser ini = new TELRATEC.CBKINIParser();
            ini.Open(pIniFilePath);
            string iniFolder = Path.GetDirectoryName(Path.GetFullPath(pIniFilePath));

            TELRATECUtilities.PARAM_languageCode = GetIniValue(ini, "languageCode", TELRATECUtilities.PARAM_languageCode);
            TELRATECUtilities.PARAM_url1 = GetIniValue(ini, "url1", "");
            TELRATECUtilities.PARAM_url2 = GetIniValue(ini, "url2", "");
            TELRATECUtilities.PARAM_url5 = GetIniValue(ini, "url5", "");
            TELRATECUtilities.PARAM_url6 = GetIniValue(ini, "url6", "");
            TELRATECUtilities.PARAM_url7 = GetIniValue(ini, "url7", "");
            TELRATECUtilities.PARAM_url8 = GetIniValue(ini, "url8", "");
            TELRATECUtilities.PARAM_Sd_Txt_File_Name = GetIniValue(ini, "SertDeposuTxtFilePath", "");
            TELRATECUtilities.PARAM_ISFINANCIALSEAL = GetIniValue(ini, "ISFINANCIALSEAL", "false");
            TELRATECUtilities.PARAM_beklenenTCKN = GetIniValue(ini, "beklenenTCKN", "");
            TELRATECUtilities.PARAM_DisclaimerMesaji = GetIniValue(ini, "DisclaimerMesaji", "");
            TELRATECUtilities.PARAM_signMode = GetIniValue(ini, "signMode", "2");
            TELRATECUtilities.PARAM_fileSignType = GetIniValue(ini, "fileSignType", "");
            TELRATECUtilities.PARAM_fileUploadURL = GetIniValue(ini, "fileUploadURL", "");
            TELRATECUtilities.PARAM_SID = GetIniValue(ini, "SID", "");
            TELRATECUtilities.PARAM_Data = GetIniValue(ini, "Data", "");
            TELRATECUtilities.timestampURL = GetIniValue(ini, "timestampURL", "");
            TELRATECUtilities.timestampUserName = GetIniValue(ini, "timestampUserName", "");
            TELRATECUtilities.timestampPassword = GetIniValue(ini, "timestampPassword", "");

            TELRATECUtilities.PARAM_SOLVERAID = SplitMultiData(GetIniValue(ini, "SOLVERAID", ""));
            TELRATECUtilities.PARAM_IS_ALREADY_SIGNED = SplitMultiData(GetIniValue(ini, "IS_ALREADY_SIGNED", ""));
            // Adresler indirme adresi (args) ya da zip içindeki dosyanın ini'ye göre yolu (zip) olabilir.
            string[] files = SplitMultiData(GetIniValue(ini, "fileDownloadURL", ""));
            for (int i = 0; i < files.Length; i++)
            {
                if (!files[i].Contains("://"))
                    files[i] = Path.Combine(iniFolder, files[i]);
            }
            TELRATECUtilities.PARAM_fileDownloadURL = files;
        }

        private static string GetIniValue(TELRATEC.CBKINIParser pIni, string pKey, string pDefault)
        {
            try
            {
                return pIni.GetProperty(pKey);
            }
            catch (KeyNotFoundException)
            {
                return pDefault;
            }
        }

        private static string[] SplitMultiData(string pValue)
        {
            if (pValue == "")
                return new string[0];
            return pValue.Split(new string[] { TELRATECUtilities.ESIGN_MULTIDATA_SEPARATOR }, StringSplitOptions.None);
        }

        /// <summary>
        /// pIsInfo true: bilgi mesajı, false: hata mesajı
        /// </summary>
        public static void ShowMessageInfoError(string pMessage, bool pIsInfo = false)
        {
            if (pIsInfo)
                MessageBox.Show(pMessage, "Bilgi", MessageBoxButtons.OK, MessageBoxIcon.Information);
            else
                MessageBox.Show(pMessage, "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        /// <summary>
        /// pLanguage "1" Türkçe, "2" English. Bilinmeyen anahtar kendisi olarak döner.
        /// </summary>
        public static string GetResourceValueByLanguage(string pKey, string pLanguage)
        {
            string[] values;
            if (!gResources.TryGetValue(pKey, out values))
                return pKey;
            return pLanguage == "2" ? values[1] : values[0];
        }

        /// <summary>
        /// Formdaki kontrollerin metinlerini seçilen dile göre ayarlar.
        /// </summary>
        public static void SetControlsResource(Control.ControlCollection pControls, Form pForm, string pLanguage)
        {
            foreach (Control control in pControls)
            {
                if (gResources.ContainsKey(control.Name))
                    control.Text = GetResourceValueByLanguage(control.Name, pLanguage);
                SetControlsResource(control.Controls, pForm, pLanguage);
            }
        }

        /// <summary>
        /// pUrl adresindeki dosyayı pFilePath'e indirir. Başarılıysa 1, değilse 0 döner.
        /// </summary>
        public static int fileDownload(string pUrl, string pFilePath)
        {
            try
            {
                using (WebClient client = new WebClient())
                {
                    client.DownloadFile(pUrl, pFilePath);
                }
                return 1;
            }
            catch (Exception ex)
            {
                TELRATECUtilities.Log("fileDownload " + pUrl + " ex : " + ex.ToString());
                return 0;
            }
        }

        public static void fileDownload_From_Base64(string pBase64, string pFilePath)
        {
            File.WriteAllBytes(pFilePath, Convert.FromBase64String(pBase64));
        }

        public static bool File_Exists(string pFilePath)
        {
            return File.Exists(pFilePath);
        }

        public static void Delete_File(string pFilePath)
        {
            File.Delete(pFilePath);
        }
    }
}
