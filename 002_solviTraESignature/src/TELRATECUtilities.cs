/*
 * Static helpers and process-wide settings for the signing client. The PARAM_* fields and
 * timestamp settings are public statics with no locking, read by GetSignMode, GetSignType and the
 * upload path. An upload goes from uploadFiles to MultipartFormDataPost, which reads each file
 * stream, names it from PARAM_SOLVERAID by position, adds Source, SID and Data fields, encodes the
 * body with GetMultipartFormData and sends it with PostForm. The remaining helpers write files,
 * zip and unzip, compute MD5 hashes and clean file names. They also keep a day-stamped log that
 * Log writes to only when a console.txt marker exists in the folder above the base directory.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Security.Cryptography;
using System.Net;
using System.Windows.Forms;
using System.IO.Compression;

namespace solviTra.ESignature
{
    /// <summary>
    /// Every member is static, so every setting here is shared by the whole process.
    /// </summary>
    public class TELRATECUtilities
    {

        /// <summary>
        /// Cleaned file names are cut to this many characters before an extension of up to six
        /// characters is put back, so a result can reach 134 characters.
        /// </summary>
        public const int MAX_FILENAME_LENGTH = 128;
        /// <summary>
        /// Returns "1" when the file name contains "~eyp~". Otherwise it returns PARAM_signMode, or
        /// "2" when that is null or empty. PARAM_signMode starts as "2", so the fallback applies
        /// only after it has been cleared. A null fileName throws before any check.
        /// </summary>
        public static string GetSignMode(string fileName)
        {
            if (fileName.Contains("~eyp~"))
                return "1";
            else if (String.IsNullOrEmpty(PARAM_signMode))
                return "2";
            else return PARAM_signMode;
        }
        /// <summary>
        /// Same pattern as GetSignMode, but PARAM_fileSignType has no initialiser, so it returns
        /// "2" until that field is set. The strings "1" and "2" match SIGN_TYPE_REGULAR and
        /// SIGN_TYPE_DETACHED.
        /// </summary>
        public static string GetSignType(string fileName)
        {
            if (fileName.Contains("~eyp~"))
                return "1";
            else if (String.IsNullOrEmpty(PARAM_fileSignType))
                return "2"; 
            else return PARAM_fileSignType;
        }
        /// <summary>
        /// Captured once, when the type initialises.
        /// </summary>
        public static string TEMP_FOLDER = Path.GetTempPath();
        public static Environment.SpecialFolder USER_HOME_FOLDER = Environment.SpecialFolder.UserProfile;
        /// <summary>
        /// Creates .sertifikadeposu under the user profile on first use. Unlike getTempFolder, the
        /// returned path has no trailing separator.
        /// </summary>
        public static string getUserHomeFolder()
        {
            string user_home =  Path.Combine(Environment.GetFolderPath(USER_HOME_FOLDER) ,".sertifikadeposu");
            if (!Directory.Exists(user_home))
                Directory.CreateDirectory(user_home);
            return user_home;
        }

        /// <summary>
        /// Builds a Dummy folder next to the executable and creates it if it is missing. The path
        /// is forced to end in a separator so callers can append a file name directly.
        /// </summary>
        public static string getTempFolder() 
        {
            string temp_folder = Path.GetDirectoryName(Application.ExecutablePath ) + "\\Dummy";

            if (!Directory.Exists(temp_folder))
                Directory.CreateDirectory(temp_folder);

            if (!temp_folder.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
            {
                temp_folder = temp_folder.Trim() + System.IO.Path.DirectorySeparatorChar.ToString();
            }

            return temp_folder;
        }
        public static byte[] PARAM_appletImage;

        public static string[] PARAM_fileDownloadURL;
        public static string PARAM_fileSignType;
        public static string[] PARAM_fileHashCodes;
        public static string[] PARAM_imzalanacakDosyalar;
        public static string PARAM_extraLog;
        public static string PARAM_REASON;
        /// <summary>
        /// Delimiter used when several values are packed into one string.
        /// </summary>
        public static string ESIGN_MULTIDATA_SEPARATOR = "@:@";
        public static string PARAM_pinHataMesaji = "";
        public static string PARAM_pinBlokeMesaji = "";
        public static string PARAM_DisclaimerMesaji = "";
        public static string PARAM_loginMesaji = "";
        public static string PARAM_zamanDamgasiHataMesaji = "";
        public static string PARAM_TCKHataMesaji = "";
        public static string PARAM_pinKilitlenmisMesaji = "";
        /// <summary>
        /// Indexed by file position in MultipartFormDataPost, so it must have at least as many
        /// entries as files are uploaded.
        /// </summary>
        public static string[] PARAM_SOLVERAID;
        public static string PARAM_fileUploadURL = "";
        public static string[] PARAM_IS_ALREADY_SIGNED;
        public static string PARAM_SOURCE = "";
        public static string PARAM_SID = "";
        public static string PARAM_Data = "";
        public static string PARAM_Data2 = "";


        public static string PARAM_closeJsFunction = "";
        public static string PARAM_finalJsFunction = "";
        public static string PARAM_finalJsFunction_Err = "";


        public static string PARAM_beklenenTCKN = "";
        public static string PARAM_encStpB64 = "";



        public static string PARAM_url1 = "";
        public static string PARAM_url2 = "";
        public static string PARAM_url3 = "";
        public static string PARAM_url4 = "";
        public static string PARAM_url5 = "";
        public static string PARAM_url6 = "";
        public static string PARAM_url7 = "";
        public static string PARAM_url8 = "";


        public static string PARAM_TsData = "";
        public static string PARAM_TsDigestAlgorithm = "";
        public static string PARAM_languageCode = "1";
        public static int PARAM_imzalanacakDosyaSayisi = 0;
        public static int PARAM_pinCount = 0;
        /// <summary>
        /// The default returned by GetSignMode when no "~eyp~" marker is present.
        /// </summary>
        public static string PARAM_signMode = "2";
        /// <summary>
        /// Sign types are compared as strings; these values line up with what GetSignType returns.
        /// </summary>
        public static string SIGN_TYPE_REGULAR = "1";
        public static string SIGN_TYPE_DETACHED = "2";
        public static string SIGN_TYPE_XADES = "6";
        public static string PARAM_Ini_File_Path = "";
        public static byte[] PARAM_Licence_XML = null;
        public static string PARAM_Always_On_Top = "0";
        public static string PARAM_Sd_Txt_File_Name = "";
        /// <summary>
        /// Kept as the text "false", not a bool, so readers must compare strings.
        /// </summary>
        public static string PARAM_ISFINANCIALSEAL = "false";


        public static string CERTIFICATE_TCNO = "";
        public static string CERTIFICATE_SIGNERNAME = "";

        /// <summary>
        /// Empty by default; nothing in this class fills the timestamp service settings.
        /// </summary>
        public static string timestampURL = "";
        public static string timestampUserName = "";
        public static string timestampPassword = "";


        /// <summary>
        /// Overwrites any existing file. Failures are logged and thrown on to the caller.
        /// </summary>
        public static void writeFile(byte[] pInput, string pOutputFileName)
        {
            // Closing the BufferedStream in finally flushes its buffer and closes the FileStream
            // under it, so the bytes reach disk even when Write throws part-way. A null pInput
            // throws inside the try, is logged and is rethrown.
            try
            {
                Stream s = null;
                try
                {
                    s = new BufferedStream(new FileStream(pOutputFileName, FileMode.Create, FileAccess.Write));
                    s.Write(pInput, 0, pInput.Length);
                }
                finally
                {
                    if (s != null)
                        s.Close();
                }
            }
            catch (Exception e)
            {
                Log("writeFile ex : " + e);
                throw;
            }
        }

        /// <summary>
        /// Posts to PARAM_fileUploadURL with user agent "ESignature" and closes the response at
        /// once. It returns true whenever no exception is thrown; an HTTP error status surfaces as
        /// a WebException from GetResponse, not as false.
        /// </summary>
        public static bool uploadFiles(Uri url, List<FileStream> pfiles)
        {
            TELRATECUtilities.MultipartFormDataPost(TELRATECUtilities.PARAM_fileUploadURL, "ESignature", new Dictionary<string, object>(), pfiles).Close();
            return true;
        }

        #region multipart form data post 
        /// <summary>
        /// All text parts of the multipart body are encoded as UTF-8.
        /// </summary>
        private static readonly Encoding encoding = Encoding.UTF8;
        /// <summary>
        /// The boundary is ten dashes followed by a new GUID in "N" format (32 hex digits), so it
        /// differs on each call. Source, SID and Data come from static state. Each stream is read
        /// from its current position and then closed, so the caller's streams cannot be reused
        /// afterwards.
        /// </summary>
        public static HttpWebResponse MultipartFormDataPost(string postUrl, string userAgent, Dictionary<string, object> postParameters, List<FileStream> pfiles)
        {
            string formDataBoundary = String.Format("----------{0:N}", Guid.NewGuid());
            string contentType = "multipart/form-data; boundary=" + formDataBoundary;
            Dictionary<string, object> param = new Dictionary<string, object>();
            param.Add("Source", "e-sign-applet");
            param.Add("SID", PARAM_SID);
            param.Add("Data", PARAM_Data);
            int i = 0;
            foreach (var file in pfiles)
            {
                var fileBytes = new byte[file.Length];
                file.Read(fileBytes, 0, fileBytes.Length);
                file.Close();
                // The extension check is case-sensitive. "abc.xml" becomes "abc.xml_sig.xml",
                // while "abc.XML" or "123" fall through to "abc.XML.pdf.p7s" or "123.pdf.p7s". A
                // shorter PARAM_SOLVERAID throws IndexOutOfRangeException.
                if (Path.GetExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) == ".xml")
                    param.Add("file" + i.ToString(), new FileParameter(fileBytes, Path.GetFileNameWithoutExtension(TELRATECUtilities.PARAM_SOLVERAID[i]) + ".xml_sig.xml"));
                else
                    param.Add("file" + i.ToString(), new FileParameter(fileBytes, TELRATECUtilities.PARAM_SOLVERAID[i] + ".pdf.p7s"));
                i++;
            }
            postParameters = param;

            byte[] formData = GetMultipartFormData(postParameters, formDataBoundary);

            return PostForm(postUrl, userAgent, contentType, formData);
        }

        /// <summary>
        /// WebRequest.Create returns a non-HTTP request for schemes such as file:, and the as-cast
        /// then yields null, hence the explicit throw. A fresh CookieContainer means no cookies
        /// carry over between posts. ContentLength is set from formData, so the body written must
        /// be exactly that array.
        /// </summary>
        private static HttpWebResponse PostForm(string postUrl, string userAgent, string contentType, byte[] formData)
        {
            HttpWebRequest request = WebRequest.Create(postUrl) as HttpWebRequest;

            if (request == null)
            {
                throw new NullReferenceException("request is not a http request");
            }

            // Set up the request properties.
            request.Method = "POST";
            request.ContentType = contentType;
            request.UserAgent = userAgent;
            request.CookieContainer = new CookieContainer();
            request.ContentLength = formData.Length;

            // Send the form data to the request.
            using (Stream requestStream = request.GetRequestStream())
            {
                requestStream.Write(formData, 0, formData.Length);
                requestStream.Close();
            }

            return request.GetResponse() as HttpWebResponse;
        }

        /// <summary>
        /// Returns an empty string for null, not a space, and any other value unchanged.
        /// </summary>
        public static string SpaceIfNull(string val)
        {
            if (val == null)
                return "";
            else return val;
        }

        /// <summary>
        /// A null FileName or ContentType is replaced when the body is built: by the field name and
        /// by application/octet-stream.
        /// </summary>
        public class FileParameter
        {
            public byte[] File { get; set; }
            public string FileName { get; set; }
            public string ContentType { get; set; }

            public FileParameter(byte[] file) : this(file, null) { }

            public FileParameter(byte[] file, string filename) : this(file, filename, null) { }

            public FileParameter(byte[] file, string filename, string contenttype)
            {
                File = file;
                FileName = filename;
                ContentType = contenttype;
            }
        }

        #endregion

        #region Zip Format 
        /// <summary>
        /// Returns false on any failure. pIsFileLengthError is set only when a combined path
        /// exceeds 248 characters. Entries are extracted in order, so a failure part-way leaves the
        /// earlier files on disk.
        /// </summary>
        public static bool Unzip(string pZipFilePath, string pOutputPath,ref bool pIsFileLengthError)
        {
            try
            {

                // Reset first, so a stale true from an earlier call cannot leak into a different
                // failure.
                pIsFileLengthError = false;
                // A null, empty or whitespace-only path returns false before any folder is
                // created.
                if (SpaceIfNull(pZipFilePath).Trim() == "")
                    return false;
                if (SpaceIfNull(pOutputPath).Trim() == "")
                    return false;

                if (!Directory.Exists(pOutputPath))
                    Directory.CreateDirectory(pOutputPath);

                // The root gets a trailing separator so that the prefix test below cannot accept a
                // sibling folder. For example, C:\out\ does not match C:\out2\a.txt, while C:\out
                // alone would.
                string outputRoot = System.IO.Path.GetFullPath(pOutputPath);
                if (!outputRoot.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
                    outputRoot += System.IO.Path.DirectorySeparatorChar;

                using (ZipArchive archive = System.IO.Compression.ZipFile.OpenRead(pZipFilePath))
                {
                    foreach (ZipArchiveEntry entry in archive.Entries)
                    {
                        // Checked on the raw combined path before normalisation. The first entry
                        // whose path exceeds 248 characters stops the loop with pIsFileLengthError
                        // set.
                        if (System.IO.Path.Combine(pOutputPath, entry.FullName).Length>248)
                        {
                            pIsFileLengthError = true;
                            return false;
                        }
                        string entryPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(pOutputPath, entry.FullName));
                        // An entry whose resolved path leaves the output root, such as "../x.txt",
                        // stops the extraction. The comparison ignores case, matching Windows
                        // paths.
                        if (!entryPath.StartsWith(outputRoot, StringComparison.OrdinalIgnoreCase))
                        {
                            Log("Unzip: entry outside of output folder : " + entry.FullName);
                            return false;
                        }
                        // Directory entries in a zip end with '/', so their Name is empty.
                        if (entry.Name.Trim() == "")
                        { //directory is selected
                            if (!Directory.Exists(entryPath))
                                Directory.CreateDirectory(entryPath);
                        }
                        else
                            entry.ExtractToFile(entryPath, true);
                    }
                }
            }
            catch (Exception ex)
            {
                Log(ex.ToString());
                return false;
            }

            return true;
        }
        /// <summary>
        /// Reports failure by returning false with a message in prefError. The empty-list and
        /// empty-name checks run before the try, so a null list or a null name throws instead of
        /// returning false.
        /// </summary>
        public static bool Zip_Files(List<string> pInputFileNamesList, string pOutputFileName, ref string prefError, int pCompressionLevel = 6, bool pEmbedOriginalFilePath = false, string pZipFileComment = "")
        {

            if (pInputFileNamesList.Count == 0)
            {
                prefError = "TELRATEC: At least one file should be specified.";
                return false;
            }
            if (pOutputFileName.Trim() == "")
            {
                prefError = "TELRATEC: Output File Name cannot be empty.";
                return false;
            }

            // A folder already sitting at the output path is deleted with its contents so the file
            // can be created there. Errors from this step are not caught here.
            if (System.IO.Directory.Exists(pOutputFileName))
                System.IO.Directory.Delete(pOutputFileName,true);

            try
            {

                using (FileStream fs = new System.IO.FileStream(pOutputFileName, System.IO.FileMode.Create))
                {
                    using (ZipArchive archive = new ZipArchive(fs, ZipArchiveMode.Create))
                    {

                        // Entries are named by file name only, so folder structure is flattened.
                        // Two inputs sharing a name produce two entries with the same name.
                        foreach (string inputFile_item in pInputFileNamesList)
                            archive.CreateEntryFromFile(inputFile_item, System.IO.Path.GetFileName(inputFile_item), Int_to_Compression_Level(pCompressionLevel));
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                prefError = ex.Message;

                return false;
            }
            finally
            {

            }

        }

        /// <summary>
        /// 0 maps to NoCompression, anything up to 6 (including negatives) maps to Fastest, and 7
        /// or more maps to Optimal. The default level of 6 therefore gives Fastest.
        /// </summary>
        static CompressionLevel Int_to_Compression_Level(int val)
        {
            if (val == 0)
                return CompressionLevel.NoCompression;
            else
                if (val <= 6)
                    return CompressionLevel.Fastest;
                else
                    return CompressionLevel.Optimal;
        }
        #endregion

        #region Md5

        /// <summary>
        /// FileShare.ReadWrite lets the hash be computed even while another process has the file
        /// open for writing.
        /// </summary>
        static FileStream GetFileStream(string pathName)
        {
            return new FileStream(pathName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        }

        /// <summary>
        /// Returns 32 uppercase hex digits: BitConverter gives "D4-1D-…" and the dashes are removed
        /// to give "D41D…". On any failure it returns "Error (message)" instead of throwing, so
        /// callers must tell the two apart by content.
        /// </summary>
        public static string GetMD5Hash(string pathName)
        {
            string strResult = "";
            string strHashData = "";

            byte[] arrbytHashValue;
            System.IO.FileStream oFileStream = null;

            System.Security.Cryptography.MD5CryptoServiceProvider
                oMD5Hasher = new
                    System.Security.Cryptography.MD5CryptoServiceProvider();

            try
            {
                oFileStream = GetFileStream(pathName);

                arrbytHashValue = oMD5Hasher.ComputeHash(oFileStream);
                oFileStream.Close();

                strHashData = System.BitConverter.ToString(arrbytHashValue);

                strHashData = strHashData.Replace("-", "");

                strResult = strHashData;
            }
            catch (System.Exception ex)
            {
                return "Error (" + ex.Message + ")";
            }
            finally
            {
                // The stream may already be closed by the try block; closing it again does
                // nothing.
                if (oFileStream != null)
                    oFileStream.Close();
                oMD5Hasher.Dispose();
            }

            return strResult;
        }
        #endregion

        #region Formatlama 

        /// <summary>
        /// Each part is "--boundary", its headers, a blank line and then its value, with CRLF
        /// placed only between parts. With boundary B and SID = "x", the part reads --B, then
        /// Content-Disposition: form-data; name="SID", a blank line, and x. The body ends with
        /// CRLF--B--CRLF. Non-file values go through string.Format, so a null value becomes empty
        /// text.
        /// </summary>
        private static byte[] GetMultipartFormData(Dictionary<string, object> postParameters, string boundary)
        {
            Stream formDataStream = new System.IO.MemoryStream();
            bool needsCLRF = false;

            foreach (var param in postParameters)
            {
                // Add a CRLF between parameters so that multiple parameters can be added.
                // Skip it on the first parameter, add it to subsequent parameters.
                if (needsCLRF)
                    formDataStream.Write(encoding.GetBytes("\r\n"), 0, encoding.GetByteCount("\r\n"));

                needsCLRF = true;

                if (param.Value is FileParameter)
                {
                    FileParameter fileToUpload = (FileParameter)param.Value;

                    // Add just the first part of this param, since we will write the file data directly to the Stream
                    string header = string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\"; filename=\"{2}\"\r\nContent-Type: {3}\r\n\r\n",
                        boundary,
                        param.Key,
                        fileToUpload.FileName ?? param.Key,
                        fileToUpload.ContentType ?? "application/octet-stream");

                    formDataStream.Write(encoding.GetBytes(header), 0, encoding.GetByteCount(header));

                    // Write the file data directly to the Stream, rather than serializing it to a string.
                    formDataStream.Write(fileToUpload.File, 0, fileToUpload.File.Length);
                }
                else
                {
                    string postData = string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\"\r\n\r\n{2}",
                        boundary,
                        param.Key,
                        param.Value);
                    formDataStream.Write(encoding.GetBytes(postData), 0, encoding.GetByteCount(postData));
                }
            }

            // Add the end of the request.  Start with a newline
            string footer = "\r\n--" + boundary + "--\r\n";
            formDataStream.Write(encoding.GetBytes(footer), 0, encoding.GetByteCount(footer));

            // Dump the Stream into a byte[]
            formDataStream.Position = 0;
            // The whole body is held in memory, so its size is limited by the size of the files
            // uploaded.
            byte[] formData = new byte[formDataStream.Length];
            formDataStream.Read(formData, 0, formData.Length);
            formDataStream.Close();

            return formData;
        }




        /// <summary>
        /// Keeps spaces and parentheses.
        /// </summary>
        public static string Remove_Illegal_Characters_From_Filename(string pFilename, bool do_path)
        {
            return Remove_Illegal_Characters_From_Filename(pFilename, false, do_path);
        }

        /// <summary>
        /// With do_path set, any directory part is stripped first. Characters that are invalid in
        /// file names become '_', line breaks become spaces, the en dash becomes '-', and the right
        /// single quote is removed. Then # &amp; / : ' become '_', and + and % are dropped. A null
        /// name throws inside the try and ends in the catch.
        /// </summary>
        public static string Remove_Illegal_Characters_From_Filename(string pFilename, bool pRemoveSpaceAndParanthesis, bool do_path)
        {
            try
            {
                if (do_path)
                {
                    pFilename = Path.GetFileName(pFilename);
                }

                char[] illegalChars = Path.GetInvalidFileNameChars();
                string retFilename = pFilename;
                foreach (char item in illegalChars)
                {
                    retFilename = retFilename.Replace(item, '_');
                }

                retFilename = retFilename.Replace("\r\n", " ");
                retFilename = retFilename.Replace("\r", " ");
                retFilename = retFilename.Replace("\n", " ");
                retFilename = retFilename.Replace("–", "-");
                retFilename = retFilename.Replace("’", "");


                retFilename = retFilename.Replace("#", "_");
                retFilename = retFilename.Replace("&", "_");
                retFilename = retFilename.Replace("/", "_");
                retFilename = retFilename.Replace(":", "_");
                retFilename = retFilename.Replace("'", "_");
                retFilename = retFilename.Replace("+", "");
                retFilename = retFilename.Replace("%", "");
                if (pRemoveSpaceAndParanthesis)
                {
                    retFilename = retFilename.Replace(" ", "_");
                    retFilename = retFilename.Replace("(", "_");
                    retFilename = retFilename.Replace(")", "_");
                }

                // burada bu şekilde replace etmememin sebebi 
                // dosya altına yazılan .nsf_.nsf_.nsf şeklindeki dosya isimlerini düzeltmek ve ona göre eklenti ekleyebilmek.
                retFilename = retFilename.Replace("__", "_").Replace("__", "_").TrimStart("_".ToCharArray()).TrimEnd("_".ToCharArray()); //sondaki "_" ları silmek için 
                // Each Replace halves a run. The two underscore passes above turn a run of four
                // underscores into one, but eight into two. These five passes turn up to 32 spaces
                // into one, but 33 into two.
                retFilename = retFilename.Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Replace("  ", " ").Trim();
                if (retFilename.Length > MAX_FILENAME_LENGTH)
                {
                    string extension = Path.GetExtension(retFilename);
                    // An extension longer than six characters, counting the dot, is not put back.
                    // For example, a 200-character name ending in ".pdf" becomes its first 128
                    // characters plus ".pdf", or 132 characters.
                    if (extension.Length > 6)
                    {
                        extension = "";
                    }
                    retFilename = retFilename.Substring(0, MAX_FILENAME_LENGTH) + extension;
                }
                return retFilename;
            }
            catch (Exception)
            {
                // Any failure yields a random name rather than an error, so the caller always gets
                // something usable as a file name.
                return CreateGUID();
            }
        }

        /// <summary>
        /// Guid.ToString() gives lowercase hex in groups split by dashes; removing the dashes
        /// leaves 32 characters.
        /// </summary>
        public static string CreateGUID()
        {
            System.Guid guid = System.Guid.NewGuid();
            string randomStr = guid.ToString();
            randomStr = randomStr.Replace("-", "");
            return randomStr;
        }


        /// <summary>
        /// Uses the parent of the application base folder, so a base of C:\app\bin\ gives
        /// C:\app\Solvitra_ESignature_Log.
        /// </summary>
        public static string Get_Log_Path()
        {
            string pathAppFolder = "";
            pathAppFolder = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.FullName;

            pathAppFolder = Path.Combine(pathAppFolder, "Solvitra_ESignature_Log");

            return pathAppFolder;
        }

        public static string Get_Log_File_Path()
        {
            string pathLog = "";

            string pathAppFolder = Get_Log_Path();
            // The yyMMdd prefix gives one log file per day, named with the local date.
            string pathFileName = System.DateTime.Now.ToString("yyMMdd") + "_[ESignature].log";



            pathLog = Path.Combine(pathAppFolder, pathFileName);

            if (!Directory.Exists(pathAppFolder))
            {
                try
                {
                    Directory.CreateDirectory(pathAppFolder);
                }
                catch (Exception )
                { throw; }
            }

            return pathLog;
        }


        /// <summary>
        /// Logging is switched on by a console.txt file in the folder above the base directory,
        /// checked through Utilities.File_Exists. When the check fails, the message is silently
        /// dropped. The prefix uses "/", which .NET formatting replaces with the current culture's
        /// date separator, and no space separates it from the message. AppendAllText creates the
        /// day's file on first write.
        /// </summary>
        public static void Log(string pMsg)
        {
            string pathAppFolder = "";
            pathAppFolder = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.FullName;

            pathAppFolder = Path.Combine(pathAppFolder, "console.txt");

            if (Utilities.File_Exists(pathAppFolder))
            {

                string pathFileName = Get_Log_File_Path();

                pMsg = "[" + System.DateTime.Now.ToString("dd/MM/yy HH:mm:ss.fff") + "]" + pMsg + Environment.NewLine;
                System.IO.File.AppendAllText(pathFileName, pMsg);
            }
        }

        #endregion
    }
}
