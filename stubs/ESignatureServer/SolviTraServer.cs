// Stand-in for the solviTra server's e-signature side (the page that starts the e-signature program): on
// http://127.0.0.1:<port>/ it serves the files the program's ini names (licence url1, validation policy url2,
// RootCertificates.zip url5 with &MD5=, certificate store url6, XML signature config url7, financial-seal
// policy url8) and the documents to sign, takes the program's multipart upload and keeps each file it receives.
// It writes a sample ini (args mode) and a sample zip (zip mode) pointing at itself and at the TrustServices TSA.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Org.BouncyCastle.OpenSsl;
using TrustServices;

namespace ESignatureServer
{
    /// <summary>One multipart upload as received: its parts in order (name, value or file name) and the folder its files are kept in.</summary>
    public class Upload
    {
        public string Folder;
        public List<KeyValuePair<string, string>> Parts = new List<KeyValuePair<string, string>>();
    }

    public class SolviTraServer : IDisposable
    {
        public const string SEPARATOR = "@:@";

        private readonly HttpListener listener = new HttpListener();
        private Thread thread;

        public int Port { get; private set; }
        public string DataFolder { get; private set; }
        /// <summary>Names of the files and documents served, in order.</summary>
        public List<string> Served { get; private set; }
        public List<Upload> Uploads { get; private set; }

        /// <summary>port 0 takes a free port.</summary>
        public SolviTraServer(int port, string dataFolder)
        {
            if (port == 0)
            {
                TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            Port = port;
            DataFolder = Path.GetFullPath(dataFolder);
            Served = new List<string>();
            Uploads = new List<Upload>();
            Directory.CreateDirectory(FilesFolder);
            Directory.CreateDirectory(DocumentsFolder);
            Directory.CreateDirectory(UploadsFolder);
        }

        public string BaseUrl { get { return "http://127.0.0.1:" + Port + "/"; } }
        public string FilesFolder { get { return Path.Combine(DataFolder, "files"); } }
        public string DocumentsFolder { get { return Path.Combine(DataFolder, "documents"); } }
        public string UploadsFolder { get { return Path.Combine(DataFolder, "uploads"); } }
        public string UploadUrl { get { return BaseUrl + "upload"; } }

        public string FileUrl(string name)
        {
            return BaseUrl + "file?name=" + Uri.EscapeDataString(name);
        }

        public string DocumentUrl(string name)
        {
            return BaseUrl + "document?name=" + Uri.EscapeDataString(name);
        }

        /// <summary>url5: the zip's URL followed by &amp;MD5= and the uppercase hex MD5 of the zip it holds now.</summary>
        public string RootCertificatesUrl()
        {
            using (MD5 md5 = MD5.Create())
                return FileUrl("RootCertificates.zip") + "&MD5=" + BitConverter.ToString(md5.ComputeHash(File.ReadAllBytes(Path.Combine(FilesFolder, "RootCertificates.zip")))).Replace("-", "");
        }

        public void Start()
        {
            listener.Prefixes.Add(BaseUrl);
            listener.Start();
            thread = new Thread(Serve) { IsBackground = true };
            thread.Start();
        }

        public void Stop()
        {
            if (listener.IsListening)
                listener.Stop();
        }

        public void Dispose()
        {
            Stop();
            listener.Close();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    Handle(context);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex);
                    try { Reply(context, 500, Encoding.UTF8.GetBytes(ex.Message)); } catch (Exception) { }
                }
            }
        }

        private void Handle(HttpListenerContext context)
        {
            HttpListenerRequest request = context.Request;
            string path = request.Url.AbsolutePath.TrimEnd('/');
            string name = Path.GetFileName(request.QueryString["name"] ?? "");
            Console.WriteLine(request.HttpMethod + " " + request.Url.PathAndQuery);
            if (request.HttpMethod == "GET" && (path == "/file" || path == "/document"))
            {
                string file = Path.Combine(path == "/file" ? FilesFolder : DocumentsFolder, name);
                if (name == "" || !File.Exists(file))
                {
                    Reply(context, 404, Encoding.UTF8.GetBytes("not found: " + name));
                    return;
                }
                lock (Served)
                    Served.Add(name);
                Reply(context, 200, File.ReadAllBytes(file));
            }
            else if (request.HttpMethod == "POST" && path == "/upload")
            {
                byte[] body;
                using (MemoryStream ms = new MemoryStream())
                {
                    request.InputStream.CopyTo(ms);
                    body = ms.ToArray();
                }
                Upload upload = Keep(request.ContentType, body);
                Reply(context, 200, Encoding.UTF8.GetBytes("OK " + upload.Parts.Count));
            }
            else
                Reply(context, 404, Encoding.UTF8.GetBytes("not found"));
        }

        private static void Reply(HttpListenerContext context, int status, byte[] body)
        {
            context.Response.StatusCode = status;
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.OutputStream.Close();
        }

        /// <summary>Splits a multipart/form-data body; files go into a new folder under uploads, the part list into parts.txt there.</summary>
        private Upload Keep(string contentType, byte[] body)
        {
            string boundary = contentType.Substring(contentType.IndexOf("boundary=", StringComparison.Ordinal) + 9).Trim('"');
            byte[] delimiter = Encoding.ASCII.GetBytes("--" + boundary);
            Upload upload = new Upload();
            lock (Uploads)
            {
                upload.Folder = Path.Combine(UploadsFolder, DateTime.Now.ToString("yyyyMMdd-HHmmss") + "-" + (Uploads.Count + 1));
                Uploads.Add(upload);
            }
            Directory.CreateDirectory(upload.Folder);

            int start = IndexOf(body, delimiter, 0);
            while (start >= 0)
            {
                start += delimiter.Length;
                if (start + 1 < body.Length && body[start] == '-' && body[start + 1] == '-')
                    break;
                int next = IndexOf(body, delimiter, start);
                if (next < 0)
                    break;
                // The part runs from after the boundary line's CRLF to before the CRLF that precedes the next boundary.
                int headerEnd = IndexOf(body, Encoding.ASCII.GetBytes("\r\n\r\n"), start);
                string headers = Encoding.UTF8.GetString(body, start + 2, headerEnd - start - 2);
                int contentStart = headerEnd + 4;
                int contentEnd = next - 2;
                byte[] content = new byte[Math.Max(0, contentEnd - contentStart)];
                Array.Copy(body, contentStart, content, 0, content.Length);

                string name = HeaderValue(headers, "name");
                string fileName = HeaderValue(headers, "filename");
                if (fileName != null)
                {
                    fileName = Path.GetFileName(fileName);
                    File.WriteAllBytes(Path.Combine(upload.Folder, fileName), content);
                    upload.Parts.Add(new KeyValuePair<string, string>(name, fileName));
                }
                else
                    upload.Parts.Add(new KeyValuePair<string, string>(name, Encoding.UTF8.GetString(content)));
                start = next;
            }
            File.WriteAllLines(Path.Combine(upload.Folder, "parts.txt"), upload.Parts.Select(p => p.Key + "=" + p.Value));
            Console.WriteLine("Upload kept in " + upload.Folder + ": " + string.Join(", ", upload.Parts.Select(p => p.Key)));
            return upload;
        }

        private static string HeaderValue(string headers, string key)
        {
            string marker = " " + key + "=\"";
            int i = headers.IndexOf(marker, StringComparison.Ordinal);
            if (i < 0)
                return null;
            i += marker.Length;
            return headers.Substring(i, headers.IndexOf('"', i) - i);
        }

        private static int IndexOf(byte[] data, byte[] pattern, int from)
        {
            for (int i = from; i <= data.Length - pattern.Length; i++)
            {
                int j = 0;
                while (j < pattern.Length && data[i + j] == pattern[j])
                    j++;
                if (j == pattern.Length)
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// Writes the files the server holds, where they are missing: the policies, RootCertificates.zip and the
        /// certificate store from the CA's root and sub-root, the XML signature config, a placeholder licence
        /// (no ESYA licence can be had; the program's licence check refuses it) and two documents to sign.
        /// The policies trust the CA's root and sub-root, kept in the folder TrustedCertificates of the data folder.
        /// </summary>
        public void PrepareFiles(TestCA ca)
        {
            WriteIfMissing(Path.Combine(FilesFolder, "license.xml"), Encoding.UTF8.GetBytes(
                "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<!-- placeholder: no ESYA licence can be had here, the licence check refuses this file -->\n<license/>\n"));
            // Signing adds the program's trusted-roots folder (setting TrustedCertificatesFolder) to this policy; the
            // timestamp and ES-X-Long step validates with this policy alone.
            string trusted = Path.Combine(DataFolder, "TrustedCertificates");
            Directory.CreateDirectory(trusted);
            WriteIfMissing(Path.Combine(trusted, "root.cer"), ca.Root.Certificate.GetEncoded());
            WriteIfMissing(Path.Combine(trusted, "subroot.cer"), ca.SubRoot.Certificate.GetEncoded());
            byte[] policy = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<policy>\n  <find>\n"
                + "    <trustedcertificate class=\"tr.gov.tubitak.uekae.esya.api.certificate.validation.find.certificate.trusted.TrustedCertificateFinderFromFileSystem\">\n"
                + "      <param name=\"dizin\" value=\"" + SecurityElement.Escape(trusted) + "\"/>\n    </trustedcertificate>\n  </find>\n</policy>\n");
            WriteIfMissing(Path.Combine(FilesFolder, "certval-policy.xml"), policy);
            WriteIfMissing(Path.Combine(FilesFolder, "certval-policy-malimuhur.xml"), policy);
            WriteIfMissing(Path.Combine(FilesFolder, "xmlsignature-config.xml"), Encoding.UTF8.GetBytes(
                "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<xml-signature-config>\n  <digest-method>http://www.w3.org/2001/04/xmlenc#sha256</digest-method>\n</xml-signature-config>\n"));

            string zip = Path.Combine(FilesFolder, "RootCertificates.zip");
            if (!File.Exists(zip))
            {
                using (ZipArchive archive = ZipFile.Open(zip, ZipArchiveMode.Create))
                {
                    AddEntry(archive, "root.cer", ca.Root.Certificate.GetEncoded());
                    AddEntry(archive, "subroot.cer", ca.SubRoot.Certificate.GetEncoded());
                }
            }
            StringWriter pem = new StringWriter();
            PemWriter writer = new PemWriter(pem);
            writer.WriteObject(ca.Root.Certificate);
            writer.WriteObject(ca.SubRoot.Certificate);
            WriteIfMissing(Path.Combine(FilesFolder, "SertifikaDeposu.svt"), Encoding.ASCII.GetBytes(pem.ToString()));

            WriteIfMissing(Path.Combine(DocumentsFolder, "sozlesme.pdf"), SamplePdf("Imzalanacak ornek sozlesme"));
            WriteIfMissing(Path.Combine(DocumentsFolder, "fatura.xml"), Encoding.UTF8.GetBytes(
                "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<fatura no=\"2026-0001\">\n  <tutar para=\"TRY\">1250.00</tutar>\n</fatura>\n"));
        }

        private static void AddEntry(ZipArchive archive, string name, byte[] data)
        {
            using (Stream s = archive.CreateEntry(name).Open())
                s.Write(data, 0, data.Length);
        }

        private static void WriteIfMissing(string path, byte[] data)
        {
            if (!File.Exists(path))
                File.WriteAllBytes(path, data);
        }

        /// <summary>A one-page PDF showing one line of text.</summary>
        public static byte[] SamplePdf(string text)
        {
            string stream = "BT /F1 18 Tf 72 720 Td (" + text + ") Tj ET";
            string[] objects =
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " + stream.Length + " >>\nstream\n" + stream + "\nendstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"
            };
            StringBuilder pdf = new StringBuilder("%PDF-1.4\n");
            List<int> offsets = new List<int>();
            for (int i = 0; i < objects.Length; i++)
            {
                offsets.Add(pdf.Length);
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objects[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append("xref\n0 ").Append(objects.Length + 1).Append("\n0000000000 65535 f \n");
            foreach (int offset in offsets)
                pdf.Append(offset.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size ").Append(objects.Length + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return Encoding.ASCII.GetBytes(pdf.ToString());
        }

        /// <summary>Args mode: the ini names this server's URLs; the documents are every file in the documents folder.</summary>
        public string WriteSampleIni(string iniPath)
        {
            string[] documents = Directory.GetFiles(DocumentsFolder).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray();
            // Ids: an .xml document keeps its name (XAdES), another its name without extension (".pdf.p7s" is added).
            string[] ids = documents.Select(d => Path.GetExtension(d) == ".xml" ? d : Path.GetFileNameWithoutExtension(d)).ToArray();
            StringBuilder ini = new StringBuilder();
            Line(ini, "languageCode", "1");
            Line(ini, "url1", FileUrl("license.xml"));
            Line(ini, "url2", FileUrl("certval-policy.xml"));
            Line(ini, "url5", RootCertificatesUrl());
            Line(ini, "url6", FileUrl("SertifikaDeposu.svt"));
            Line(ini, "url7", FileUrl("xmlsignature-config.xml"));
            Line(ini, "url8", FileUrl("certval-policy-malimuhur.xml"));
            Line(ini, "SertDeposuTxtFilePath", "SertifikaDeposu.txt");
            Line(ini, "ISFINANCIALSEAL", "false");
            Line(ini, "beklenenTCKN", "-");
            Line(ini, "DisclaimerMesaji", "Imzalanan belgeler sunucuya gonderilir.<br><br>Signed documents are sent to the server.");
            Line(ini, "signMode", "2");
            Line(ini, "fileSignType", "6");
            Line(ini, "fileDownloadURL", string.Join(SEPARATOR, documents.Select(DocumentUrl)));
            Line(ini, "SOLVERAID", string.Join(SEPARATOR, ids));
            Line(ini, "IS_ALREADY_SIGNED", string.Join(SEPARATOR, documents.Select(d => d.EndsWith(".p7s") ? "1" : "0")));
            Line(ini, "fileUploadURL", UploadUrl);
            Line(ini, "SID", Guid.NewGuid().ToString("N"));
            Line(ini, "Data", "ornek");
            File.WriteAllText(iniPath, ini.ToString(), Encoding.ASCII);
            return Path.GetFullPath(iniPath);
        }

        /// <summary>
        /// Zip mode: a zip holding an ini and the documents; the licence, policy, root certificates and store are
        /// carried in the ini as Base64, the XML config stays a URL, timestamps come from tsaUrl.
        /// </summary>
        public string WriteSampleZip(string zipPath, string tsaUrl)
        {
            string[] documents = Directory.GetFiles(DocumentsFolder, "*.pdf").Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray();
            StringBuilder ini = new StringBuilder();
            Line(ini, "languageCode", "1");
            Line(ini, "url1", Base64("license.xml"));
            Line(ini, "url2", Base64("certval-policy.xml"));
            Line(ini, "url5", Base64("RootCertificates.zip"));
            Line(ini, "url6", Base64("SertifikaDeposu.svt"));
            Line(ini, "url7", FileUrl("xmlsignature-config.xml"));
            Line(ini, "SertDeposuTxtFilePath", "SertifikaDeposu.txt");
            Line(ini, "ISFINANCIALSEAL", "false");
            Line(ini, "beklenenTCKN", "-");
            Line(ini, "signMode", "2");
            Line(ini, "fileDownloadURL", string.Join(SEPARATOR, documents));
            Line(ini, "SOLVERAID", string.Join(SEPARATOR, documents.Select(Path.GetFileNameWithoutExtension)));
            Line(ini, "IS_ALREADY_SIGNED", string.Join(SEPARATOR, documents.Select(d => "0")));
            Line(ini, "timestampURL", tsaUrl);

            if (File.Exists(zipPath))
                File.Delete(zipPath);
            using (ZipArchive archive = ZipFile.Open(zipPath, ZipArchiveMode.Create))
            {
                AddEntry(archive, Path.GetFileNameWithoutExtension(zipPath) + ".ini", Encoding.ASCII.GetBytes(ini.ToString()));
                foreach (string document in documents)
                    AddEntry(archive, document, File.ReadAllBytes(Path.Combine(DocumentsFolder, document)));
            }
            return Path.GetFullPath(zipPath);
        }

        private string Base64(string file)
        {
            return Convert.ToBase64String(File.ReadAllBytes(Path.Combine(FilesFolder, file)));
        }

        private static void Line(StringBuilder ini, string key, string value)
        {
            ini.Append(key).Append('=').Append(value).Append("\r\n");
        }
    }
}
