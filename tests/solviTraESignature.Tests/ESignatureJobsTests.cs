/*
 * Tests drive the signing form, its upload, zip and ini helpers and the signer against a local
 * server started per test. They reach frmSignature's private fields and methods through
 * reflection. Signer objects are put straight into private fields because building them past the
 * licence check throws. Many tests change static state that outlives a test, such as the
 * trusted-roots folder, the param file name, TEMP_FOLDER and PARAM_ values, and put the old value
 * back in a finally block. Modal dialogs are answered by a WinForms Timer that polls the open
 * forms while ShowDialog runs its message loop.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using ESignatureServer;
using ImzaDogrulamaKutuphanesi;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Cms;
using Xunit;

namespace solviTra.ESignature.Tests
{
    /// <summary>The program's two modes against the solviTra server stand-in.</summary>
    public class ESignatureJobsTests
    {
        /// <summary>
        /// Static is included so one set of flags finds both instance members like gStorePath and
        /// static ones like gTrustedCertificatesFolder or gParamFileName.
        /// </summary>
        private const BindingFlags Private = BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        /// <summary>
        /// Files are prepared with the shared CA before Start is called; the caller owns the
        /// returned server and disposes it with using.
        /// </summary>
        private static SolviTraServer StartServer()
        {
            SolviTraServer server = new SolviTraServer(0, SigningPki.NewFolder("sunucu"));
            server.PrepareFiles(SigningPki.CA);
            server.Start();
            return server;
        }

        /// <summary>
        /// Only non-public methods of frmSignature are found with these flags, so a public name
        /// would give a null method and a NullReferenceException rather than a call.
        /// </summary>
        private static object Invoke(object target, string method, params object[] args)
        {
            try
            {
                return typeof(frmSignature).GetMethod(method, Private).Invoke(target, args);
            }
            catch (TargetInvocationException ex)
            {
                // Reflection wraps whatever the method throws in TargetInvocationException;
                // rethrowing the inner exception through ExceptionDispatchInfo keeps its original
                // stack trace, which the tests search for LicenseUtil.setLicenseXml.
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                // Never reached, but the compiler cannot tell that Throw does not return, so the
                // method needs this to end every path.
                throw;
            }
        }

        /// <summary>
        /// The field is static, so it is read and written with a null target and a change stays for
        /// every later test until restored.
        /// </summary>
        private static readonly FieldInfo RootsField = typeof(frmSignature).GetField("gTrustedCertificatesFolder", Private);

        /// <summary>
        /// The store path is an instance field and only affects this form, while the trusted-roots
        /// folder is static, so its previous value is returned for the caller to restore in
        /// finally.
        /// </summary>
        private static object UseNewFolders(frmSignature form, out string store, out string roots)
        {
            store = SigningPki.NewFolder("depo");
            roots = SigningPki.NewFolder("guvenilir");
            typeof(frmSignature).GetField("gStorePath", Private).SetValue(form, store);
            object before = RootsField.GetValue(null);
            RootsField.SetValue(null, roots);
            return before;
        }

        [Fact]
        public void ParameterInitFillsTheFieldsFromTheIni()
        {
            string dir = SigningPki.NewFolder("ini");
            string ini = Path.Combine(dir, "params.ini");
            File.WriteAllText(ini, "languageCode=2\r\n"
                + "url1=http://127.0.0.1:1/file?name=license.xml\r\n"
                + "url5=http://127.0.0.1:1/file?name=RootCertificates.zip&MD5=ABC\r\n"
                + "SertDeposuTxtFilePath=deposu.txt\r\n"
                + "fileDownloadURL=http://127.0.0.1:1/document?name=a.pdf@:@belge.pdf\r\n"
                + "SOLVERAID=a@:@b.xml\r\n"
                + "IS_ALREADY_SIGNED=0@:@1\r\n"
                + "fileUploadURL=http://127.0.0.1:1/upload\r\n");
            // Set to "true" beforehand so the later check for "false" proves a key missing from
            // the ini is reset to its default rather than keeping the earlier value.
            TELRATECUtilities.PARAM_ISFINANCIALSEAL = "true";

            // Lists in the ini use "@:@" between items, as in fileDownloadURL, SOLVERAID and
            // IS_ALREADY_SIGNED, and come back as arrays.
            Utilities.parameterInit(false, ini);

            Assert.Equal("2", TELRATECUtilities.PARAM_languageCode);
            Assert.Equal("http://127.0.0.1:1/file?name=license.xml", TELRATECUtilities.PARAM_url1);
            Assert.Equal("http://127.0.0.1:1/file?name=RootCertificates.zip&MD5=ABC", TELRATECUtilities.PARAM_url5);
            Assert.Equal("deposu.txt", TELRATECUtilities.PARAM_Sd_Txt_File_Name);
            // A URL stays as it is; a zip's file name is taken beside the ini.
            Assert.Equal(new[] { "http://127.0.0.1:1/document?name=a.pdf", Path.Combine(dir, "belge.pdf") }, TELRATECUtilities.PARAM_fileDownloadURL);
            // Two items here give a two-element array, one per document in the same order as
            // fileDownloadURL.
            Assert.Equal(new[] { "a", "b.xml" }, TELRATECUtilities.PARAM_SOLVERAID);
            Assert.Equal(new[] { "0", "1" }, TELRATECUtilities.PARAM_IS_ALREADY_SIGNED);
            Assert.Equal("http://127.0.0.1:1/upload", TELRATECUtilities.PARAM_fileUploadURL);
            // Keys the ini leaves out take their defaults.
            Assert.Equal("", TELRATECUtilities.PARAM_url2);
            Assert.Equal("false", TELRATECUtilities.PARAM_ISFINANCIALSEAL);
            // With languageCode 2 the resource lookup gives the English text of the message.
            Assert.Equal("Please select a certificate.", Utilities.GetResourceValueByLanguage("MSG_Select_Certificate", TELRATECUtilities.PARAM_languageCode));
        }

        [Fact]
        public void PolicyDownloadsLandWhereTheFormReadsThemAndTheRootZipOnlyWhenItsMd5Differs()
        {
            using (SolviTraServer server = StartServer())
            using (frmSignature form = new frmSignature(new string[0]))
            {
                // Fresh folders make the later existence checks prove the files came from this
                // download and not from an earlier test.
                object rootsBefore = UseNewFolders(form, out string store, out string roots);
                try
                {
                    // The sample ini written by the server points every url key at that server,
                    // including the MD5 of its current root zip.
                    Utilities.parameterInit(false, server.WriteSampleIni(Path.Combine(server.DataFolder, "sample.ini")));

                    // The downloads all land before the signer is made, where the ESYA licence is refused.
                    Exception refused = Assert.ThrowsAny<Exception>(() => Invoke(form, "DownloadAndSetTubitakPolicyFiles"));
                    // Only the stack trace is checked, since the exception type of the refusal is
                    // not asserted.
                    Assert.Contains("LicenseUtil.setLicenseXml", refused.StackTrace);
                    string license = Path.Combine(Application.StartupPath, "license");
                    // The downloaded license.xml is stored under the name license_xml in a license
                    // folder beside the program.
                    Assert.Equal(File.ReadAllBytes(Path.Combine(server.FilesFolder, "license.xml")), File.ReadAllBytes(Path.Combine(license, "license_xml")));
                    Assert.Equal(File.ReadAllBytes(Path.Combine(server.FilesFolder, "certval-policy.xml")), File.ReadAllBytes(Path.Combine(store, "certval-policy_xml")));
                    Assert.Equal(File.ReadAllBytes(Path.Combine(server.FilesFolder, "xmlsignature-config.xml")), File.ReadAllBytes(Path.Combine(license, "xmlsignature-config.xml")));
                    Assert.Equal(File.ReadAllBytes(Path.Combine(server.FilesFolder, "certval-policy-malimuhur.xml")), File.ReadAllBytes(Path.Combine(store, "certval-policy-malimuhur.xml")));
                    // The store file is only checked for presence; it also acts as the marker that
                    // stops a second download below.
                    Assert.True(File.Exists(Path.Combine(store, "SertifikaDeposu.svt")));
                    // The root zip is unpacked into the trusted-roots folder, one file per entry.
                    Assert.Equal(new[] { "root.cer", "subroot.cer" }, Directory.GetFiles(roots).Select(Path.GetFileName).OrderBy(n => n));
                    // Served records each requested file name, so counting it shows how many times
                    // a file was fetched.
                    Assert.Equal(1, server.Served.Count(n => n == "RootCertificates.zip"));

                    // Same zip on the server: not fetched again; nor is the store, whose marker file now exists.
                    Assert.ThrowsAny<Exception>(() => Invoke(form, "DownloadAndSetTubitakPolicyFiles"));
                    Assert.Equal(1, server.Served.Count(n => n == "RootCertificates.zip"));
                    Assert.Equal(1, server.Served.Count(n => n == "SertifikaDeposu.svt"));

                    // A new zip on the server, so a new MD5 in the ini: fetched and unpacked again.
                    File.Delete(Path.Combine(server.FilesFolder, "RootCertificates.zip"));
                    // The new zip holds only yeni.cer, so its MD5 differs from the one the earlier
                    // ini carried.
                    using (ZipArchive zip = ZipFile.Open(Path.Combine(server.FilesFolder, "RootCertificates.zip"), ZipArchiveMode.Create))
                    using (Stream entry = zip.CreateEntry("yeni.cer").Open())
                        entry.Write(SigningPki.CA.Root.Certificate.GetEncoded(), 0, SigningPki.CA.Root.Certificate.GetEncoded().Length);
                    // Re-reading a freshly written ini picks up the new zip's MD5, which is what
                    // makes the next run fetch it again.
                    Utilities.parameterInit(false, server.WriteSampleIni(Path.Combine(server.DataFolder, "sample.ini")));
                    Assert.ThrowsAny<Exception>(() => Invoke(form, "DownloadAndSetTubitakPolicyFiles"));
                    Assert.Equal(2, server.Served.Count(n => n == "RootCertificates.zip"));
                    Assert.True(File.Exists(Path.Combine(roots, "yeni.cer")));
                }
                finally
                {
                    // Only the static roots folder needs restoring; the store path dies with the
                    // form.
                    RootsField.SetValue(null, rootsBefore);
                }
            }
        }

        [Fact]
        public void UploadSendsThePartsInOrderAndTheServerKeepsThem()
        {
            using (SolviTraServer server = StartServer())
            {
                string dir = SigningPki.NewFolder("gonder");
                // The bytes are not a real signature; the upload sends file content as it is.
                File.WriteAllBytes(Path.Combine(dir, "a.pdf.p7s"), new byte[] { 0x30, 0x82, 0x00, 0x01, 0xFF });
                File.WriteAllText(Path.Combine(dir, "b.xml_sig.xml"), "<fatura><Signature/></fatura>");
                // The server receives the upload even though the Uri passed below points at port
                // 1, so the target comes from PARAM_fileUploadURL.
                TELRATECUtilities.PARAM_fileUploadURL = server.UploadUrl;
                TELRATECUtilities.PARAM_SID = "oturum-1";
                TELRATECUtilities.PARAM_Data = "veri";
                TELRATECUtilities.PARAM_SOLVERAID = new[] { "a", "b.xml" };
                List<FileStream> files = new List<FileStream>
                {
                    new FileStream(Path.Combine(dir, "a.pdf.p7s"), FileMode.Open, FileAccess.Read),
                    new FileStream(Path.Combine(dir, "b.xml_sig.xml"), FileMode.Open, FileAccess.Read)
                };

                // Returns true once the server accepts the request.
                Assert.True(TELRATECUtilities.uploadFiles(new Uri("http://127.0.0.1:1/unused"), files));

                Upload upload = Assert.Single(server.Uploads);
                // The fields go in a fixed order: Source, SID and Data first, then one fileN part
                // per stream, numbered from 0 and carrying the file name.
                Assert.Equal(new[] { "Source=e-sign-applet", "SID=oturum-1", "Data=veri", "file0=a.pdf.p7s", "file1=b.xml_sig.xml" },
                    upload.Parts.Select(p => p.Key + "=" + p.Value));
                Assert.Equal(File.ReadAllBytes(Path.Combine(dir, "a.pdf.p7s")), File.ReadAllBytes(Path.Combine(upload.Folder, "a.pdf.p7s")));
                Assert.Equal(File.ReadAllBytes(Path.Combine(dir, "b.xml_sig.xml")), File.ReadAllBytes(Path.Combine(upload.Folder, "b.xml_sig.xml")));

                // Each upload frees its connection, so more uploads than connections to one server go through.
                for (int n = 0; n < 3; n++)
                    Assert.True(TELRATECUtilities.uploadFiles(null, new List<FileStream> { new FileStream(Path.Combine(dir, "a.pdf.p7s"), FileMode.Open, FileAccess.Read) }));
                // One upload from above plus three from the loop.
                Assert.Equal(4, server.Uploads.Count);

                // A server that answers with an error makes the upload throw, which the form turns into RES=0.
                TELRATECUtilities.PARAM_fileUploadURL = server.BaseUrl + "yok";
                files = new List<FileStream> { new FileStream(Path.Combine(dir, "a.pdf.p7s"), FileMode.Open, FileAccess.Read) };
                // The failure comes out as a WebException rather than a false return.
                Assert.Throws<System.Net.WebException>(() => TELRATECUtilities.uploadFiles(null, files));
            }
        }

        /// <summary>Args mode behind the licence check: the PDF signed CAdES (detached), the XML XAdES; no temporary files left.</summary>
        [Fact]
        public void ArgsModeSignsTheDocumentsUploadsThemAndWritesRes1()
        {
            using (SolviTraServer server = StartServer())
            {
                string ini = server.WriteSampleIni(Path.Combine(server.DataFolder, "sample.ini"));
                Utilities.parameterInit(false, ini);
                // TEMP_FOLDER is static and restored in finally; a fresh folder lets the test
                // check it is left empty.
                string tempBefore = TELRATECUtilities.TEMP_FOLDER;
                TELRATECUtilities.TEMP_FOLDER = SigningPki.NewFolder("gecici");
                // The form writes its result file next to this path, as ini + ".rst", which the
                // test reads at the end.
                FieldInfo paramFile = typeof(frmSignature).GetField("gParamFileName", Private);
                object before = paramFile.GetValue(null);
                paramFile.SetValue(null, ini);
                // The card holding the qualified certificate is made available before Load_Devices
                // lists the devices.
                SigningPki.InsertCards(SigningPki.Qualified);
                try
                {
                    using (frmSignature form = new frmSignature(new[] { ini }))
                    {
                        // The form's CAdES signer is replaced by one built behind the licence
                        // check, so btnSign_Click can sign.
                        typeof(frmSignature).GetField("gcbksigner", Private).SetValue(form, SigningPki.SignerBehindLicence());
                        // The XML signer takes its licence from the folder it is handed, which is refused; it is made behind that check.
                        string licence = SigningPki.NewFolder("lisans");
                        File.WriteAllText(Path.Combine(licence, "license_xml"), "<license/>");
                        // Shows that the real XML signer's constructor stops at the licence check.
                        Assert.Contains("LicenseUtil.setLicenseXml", Assert.ThrowsAny<Exception>(() => new CBKXMLSigner(licence, "SHA1,MD5", "", null)).StackTrace);
                        // GetUninitializedObject makes the XML signer without running its
                        // constructor, so the licence check is skipped; the signed XML below shows
                        // signing still works with it.
                        typeof(frmSignature).GetField("gcbkxmlsigner", Private).SetValue(form, FormatterServices.GetUninitializedObject(typeof(CBKXMLSigner)));
                        // Load_Devices reads the inserted card so the certificate list and the PIN
                        // box can be used.
                        Invoke(form, "Load_Devices");
                        ((TextBox)typeof(frmSignature).GetField("txtPassword", Private).GetValue(form)).Text = SigningPki.Pin;

                        // The sender and EventArgs.Empty match the click handler's signature.
                        Invoke(form, "btnSign_Click", form, EventArgs.Empty);
                    }

                    Upload upload = Assert.Single(server.Uploads);
                    // Two documents give file0 and file1 after the three fixed fields.
                    Assert.Equal(new[] { "Source", "SID", "Data", "file0", "file1" }, upload.Parts.Select(p => p.Key));
                    // Signed XML gets the suffix _sig.xml and the PDF gets .p7s; the XML is sent
                    // first here.
                    Assert.Equal(new[] { "fatura.xml_sig.xml", "sozlesme.pdf.p7s" }, upload.Parts.Skip(3).Select(p => p.Value));
                    // PreserveWhitespace keeps the text exactly as signed, so the digest check
                    // does not fail on reformatting.
                    XmlDocument xml = new XmlDocument { PreserveWhitespace = true };
                    xml.Load(Path.Combine(upload.Folder, "fatura.xml_sig.xml"));
                    SignedXml signedXml = new SignedXml(xml);
                    signedXml.LoadXml((XmlElement)xml.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
                    X509Certificate2 card = new X509Certificate2(SigningPki.Qualified.Certificate.GetEncoded());
                    // Passing true verifies only the signature value against the card's key,
                    // without building a chain.
                    Assert.True(signedXml.CheckSignature(card, true));
                    // The issuer in RFC 2253 form, CN first.
                    Assert.Equal("CN=Test Alt ESHS,O=Test ESHS,C=TR", xml.GetElementsByTagName("X509IssuerName", SignedXml.XmlDsigNamespaceUrl)[0].InnerText);
                    // The signature covers the document: a changed amount fails the check.
                    xml.GetElementsByTagName("tutar")[0].InnerText = "9999.00";
                    // The same SignedXml is reused, so this re-check reads the edited document.
                    Assert.False(signedXml.CheckSignature(card, true));
                    // The detached check below builds a chain, so the test roots are trusted
                    // first.
                    SigningPki.TrustRootsIn004();
                    // The .p7s holds no document, so the original PDF is read from the server's
                    // documents folder for the check.
                    Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.ayrikImzaDogrula(
                        File.ReadAllBytes(Path.Combine(upload.Folder, "sozlesme.pdf.p7s")), File.ReadAllBytes(Path.Combine(server.DocumentsFolder, "sozlesme.pdf"))).getImzaDogrulamaSonucu());

                    // Temporary copies made during signing must all be deleted once the job ends.
                    Assert.Empty(Directory.GetFiles(TELRATECUtilities.TEMP_FOLDER));
                    // Only the start is compared because SignDate holds the time of signing; DATA
                    // items are separated by "@:@" and name#value by "#".
                    Assert.StartsWith("RES=1\r\nCERT=Ayse Yilmaz\r\nDATA=SignerName#Ayse Yilmaz@:@SignDate#", File.ReadAllText(ini + ".rst"));
                }
                finally
                {
                    TELRATECUtilities.TEMP_FOLDER = tempBefore;
                    paramFile.SetValue(null, before);
                }
            }
        }

        /// <summary>Zip mode behind the licence check: the PDF signed CAdES (detached), made ES-X-Long under the server's policy.</summary>
        [Fact]
        public void ZipModeSignsTheZipsFilesAsESXLongAndSavesTheSignedZip()
        {
            using (SolviTraServer server = StartServer())
            using (frmSignature form = new frmSignature())
            {
                string dir = SigningPki.NewFolder("zipkip");
                // The TSA URL goes into the zip's ini so the signer can fetch the timestamp that
                // ES-X-Long needs.
                string zip = server.WriteSampleZip(Path.Combine(dir, "sample.zip"), SigningPki.Server.TsaUrl);
                // The save dialog is answered with this path, which is named after the zip with
                // _Signed added.
                string saved = Path.Combine(dir, "sample_Signed.zip");
                object rootsBefore = UseNewFolders(form, out string store, out string roots);
                string tempBefore = TELRATECUtilities.TEMP_FOLDER;
                TELRATECUtilities.TEMP_FOLDER = SigningPki.NewFolder("gecici");
                // The dialogs are answered as a user does.
                List<string> messages = new List<string>();
                // A WinForms Timer ticks on the UI thread, which keeps running while ShowDialog
                // waits, so it can reach each modal dialog.
                Timer answer = new Timer { Interval = 50 };
                answer.Tick += (s, e) =>
                {
                    // ToList takes a snapshot because clicking or setting DialogResult closes
                    // forms and changes OpenForms while looping.
                    foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    {
                        // A combo box in DropDown style is the editable file name box, which marks
                        // a save dialog.
                        ComboBox fileName = AllControls(box).OfType<ComboBox>().FirstOrDefault(c => c.DropDownStyle == ComboBoxStyle.DropDown);
                        // The file chooser gets the zip to sign; a save dialog gets the target
                        // path; any other modal form is treated as a message box.
                        if (box is frmAddFile || fileName != null)
                        {
                            (fileName ?? (Control)box.Controls.OfType<TextBox>().First()).Text = box is frmAddFile ? zip : saved;
                            box.AcceptButton.PerformClick();
                        }
                        else
                        {
                            // The message text is read from the box's private msgbox_text field
                            // before closing it, so the final message can be checked.
                            messages.Add((string)box.GetType().GetField("msgbox_text", Private).GetValue(box));
                            box.DialogResult = DialogResult.OK;
                        }
                    }
                };
                answer.Start();
                try
                {
                    frmAddFile chooser = new frmAddFile();
                    chooser.ShowDialog();
                    // FileResult OK shows the chooser accepted the zip and set PARAM_Ini_File_Path
                    // to the ini taken from it.
                    Assert.Equal(DialogResult.OK, chooser.FileResult);
                    // Reading the zip's ini fills the PARAM_ values the policy copy step uses.
                    Utilities.parameterInit(false, TELRATECUtilities.PARAM_Ini_File_Path);
                    // The ini's licence, policy and roots are laid out, then the signer is made, where the licence is refused.
                    Assert.Contains("LicenseUtil.setLicenseXml", Assert.ThrowsAny<Exception>(() => Invoke(form, "CopyAndSetTubitakPolicyFiles")).StackTrace);
                    // The policy is read back from the store so the signer below gets the same
                    // bytes the form laid out.
                    byte[] policy = File.ReadAllBytes(Path.Combine(store, "certval-policy_xml"));
                    Assert.Equal(File.ReadAllBytes(Path.Combine(server.FilesFolder, "certval-policy.xml")), policy);
                    // Behind the check: the signer with the policy read, the policy set as the form sets it next, zip mode.
                    typeof(frmSignature).GetField("gcbksigner", Private).SetValue(form, SigningPki.SignerBehindLicence(Encoding.UTF8.GetString(policy)));
                    // false and the roots folder are passed as the form passes them after building
                    // the signer.
                    TELRATECSigner.SetPolicy(false, roots, policy);
                    // gIsZip sends btnSign_Click down the zip path, which ends with the save
                    // dialog.
                    typeof(frmSignature).GetField("gIsZip", Private).SetValue(form, true);
                    SigningPki.InsertCards(SigningPki.Qualified);
                    Invoke(form, "Load_Devices");
                    ((TextBox)typeof(frmSignature).GetField("txtPassword", Private).GetValue(form)).Text = SigningPki.Pin;

                    Invoke(form, "btnSign_Click", form, EventArgs.Empty);
                }
                finally
                {
                    answer.Dispose();
                    // The licence XML is static and was set while reading the zip's ini, so it is
                    // cleared for later tests.
                    TELRATECUtilities.PARAM_Licence_XML = null;
                    RootsField.SetValue(null, rootsBefore);
                    TELRATECUtilities.TEMP_FOLDER = tempBefore;
                }

                // The last message box is the save confirmation, which names the saved path.
                Assert.Equal(saved + " yoluna başarılı bir şekilde kaydedilmiştir.", messages.Last());
                using (ZipArchive signed = ZipFile.OpenRead(saved))
                {
                    // The signed zip holds the original files plus one .p7s per signed document;
                    // ordinal order keeps the comparison culture-independent.
                    Assert.Equal(new[] { "sample.ini", "sozlesme.pdf", "sozlesme.pdf.p7s" }, signed.Entries.Select(e => e.FullName).OrderBy(n => n, StringComparer.Ordinal));
                    byte[] p7s;
                    using (MemoryStream ms = new MemoryStream())
                    {
                        using (Stream entry = signed.GetEntry("sozlesme.pdf.p7s").Open())
                            entry.CopyTo(ms);
                        p7s = ms.ToArray();
                    }
                    // Single fails the test if the .p7s holds more or fewer than one signer.
                    SignerInformation signer = new CmsSignedData(p7s).GetSignerInfos().GetSigners().Cast<SignerInformation>().Single();
                    // These five unsigned attributes are the signature timestamp, the certificate
                    // and revocation references and their values that ES-X-Long carries.
                    foreach (DerObjectIdentifier id in new[] { PkcsObjectIdentifiers.IdAASignatureTimeStampToken, PkcsObjectIdentifiers.IdAAEtsCertificateRefs,
                        PkcsObjectIdentifiers.IdAAEtsRevocationRefs, PkcsObjectIdentifiers.IdAAEtsCertValues, PkcsObjectIdentifiers.IdAAEtsRevocationValues })
                        Assert.NotNull(signer.UnsignedAttributes?[id]);
                    SigningPki.TrustRootsIn004();
                    Assert.Equal(DogrulamaNesnesi.IMZA_GECERLI, DogrulamaNesnesi.ayrikImzaDogrula(
                        p7s, File.ReadAllBytes(Path.Combine(server.DocumentsFolder, "sozlesme.pdf"))).getImzaDogrulamaSonucu());
                }
            }
        }

        /// <summary>Zip mode: when the save dialog is cancelled, the signed files stay in their folder and no zip is written.</summary>
        [Fact]
        public void ZipModeKeepsTheSignedFilesWhenTheSaveIsCancelled()
        {
            string dir = Path.Combine(SigningPki.NewFolder("iptal"), "belgeler");
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "a.pdf"), "%PDF-1.4\n%%EOF\n");
            // The download entry is a local path, so the document is read from disk without the
            // server.
            TELRATECUtilities.PARAM_fileDownloadURL = new[] { Path.Combine(dir, "a.pdf") };
            TELRATECUtilities.PARAM_signMode = "2";
            TELRATECUtilities.PARAM_beklenenTCKN = "";
            // An empty timestamp URL leaves the signature without a timestamp, so no TSA is needed
            // in this test.
            TELRATECUtilities.timestampURL = "";
            SigningPki.InsertCards(SigningPki.Qualified);
            Timer answer = new Timer { Interval = 50 };
            answer.Tick += (s, e) =>
            {
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                    box.DialogResult = AllControls(box).OfType<ComboBox>().Any(c => c.DropDownStyle == ComboBoxStyle.DropDown) ? DialogResult.Cancel : DialogResult.OK;
            };
            answer.Start();
            try
            {
                using (frmSignature form = new frmSignature())
                {
                    typeof(frmSignature).GetField("gcbksigner", Private).SetValue(form, SigningPki.SignerBehindLicence());
                    typeof(frmSignature).GetField("gIsZip", Private).SetValue(form, true);
                    Invoke(form, "Load_Devices");
                    ((TextBox)typeof(frmSignature).GetField("txtPassword", Private).GetValue(form)).Text = SigningPki.Pin;

                    Invoke(form, "btnSign_Click", form, EventArgs.Empty);
                }
            }
            finally
            {
                answer.Dispose();
            }

            // The .p7s stays beside the PDF in the unpacked folder after the cancel.
            Assert.True(File.Exists(Path.Combine(dir, "a.pdf.p7s")));
            Assert.False(File.Exists("belgeler_Signed.zip"));
        }

        [Fact]
        public void WritingASignedFileIntoAMissingFolderFails()
        {
            // The "yok" folder is never created, so the write has no folder to go into.
            string missing = Path.Combine(SigningPki.NewFolder("yaz"), "yok", "a.pdf.p7s");
            // ThrowsAny accepts any IOException subtype, such as DirectoryNotFoundException.
            Assert.ThrowsAny<IOException>(() => TELRATECUtilities.writeFile(new byte[] { 0x30 }, missing));
        }

        private static IEnumerable<Control> AllControls(Control control)
        {
            // Walks the tree depth-first, yielding each control before its children, so controls
            // nested in panels are found too.
            return control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(AllControls(c)));
        }

        /// <summary>After a start stopped by the licence refusal no signer was made, so signing fails.</summary>
        [Fact]
        public void AFailedSigningWritesRes0()
        {
            // The ini file is never written; only its path matters, as the base of the .rst file.
            string ini = Path.Combine(SigningPki.NewFolder("sonuc"), "params.ini");
            FieldInfo paramFile = typeof(frmSignature).GetField("gParamFileName", Private);
            object before = paramFile.GetValue(null);
            paramFile.SetValue(null, ini);
            TELRATECUtilities.PARAM_beklenenTCKN = "";
            // The signer name is preset because it goes into CERT and DATA even when signing
            // fails.
            TELRATECUtilities.CERTIFICATE_SIGNERNAME = "Ayse Yilmaz";
            try
            {
                using (frmSignature form = new frmSignature(new[] { ini }))
                {
                    ComboBox certificates = (ComboBox)typeof(frmSignature).GetField("cmbCertificate", Private).GetValue(form);
                    // The item text is put in directly because no card is read in this test.
                    certificates.Items.Add("12345678901 - TR - Ankara - Ayse Yilmaz");
                    certificates.SelectedIndex = 0;
                    ((TextBox)typeof(frmSignature).GetField("txtPassword", Private).GetValue(form)).Text = "1234";

                    // gcbksigner is never set here, so the signing step fails and the form writes
                    // RES=0.
                    Invoke(form, "btnSign_Click", form, EventArgs.Empty);
                }
                // On failure DATA carries only SignerName, without a SignDate.
                Assert.Equal("RES=0\r\nCERT=Ayse Yilmaz\r\nDATA=SignerName#Ayse Yilmaz\r\n", File.ReadAllText(ini + ".rst"));
            }
            finally
            {
                paramFile.SetValue(null, before);
            }
        }

        [Fact]
        public void ZipModeUnzipAndZipFilesKeepTheFileNames()
        {
            string dir = SigningPki.NewFolder("zip");
            string chosen = Path.Combine(dir, "Belgeler.zip");
            // The names include a space and non-ASCII letters to show they survive both unpacking
            // and packing.
            string[] names = { "Belgeler.ini", "Sözleşme 1.pdf", "fatura.xml" };
            using (ZipArchive zip = ZipFile.Open(chosen, ZipArchiveMode.Create))
                foreach (string name in names)
                    using (StreamWriter w = new StreamWriter(zip.CreateEntry(name).Open()))
                        w.Write("icerik " + name);

            string folder = Path.Combine(dir, "Belgeler");
            bool tooLong = false;
            // tooLong is passed by ref for Unzip to set; its value is not checked here.
            Assert.True(TELRATECUtilities.Unzip(chosen, folder, ref tooLong));
            Assert.Equal(names.OrderBy(n => n, StringComparer.Ordinal), Directory.GetFiles(folder).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal));
            Assert.Equal("icerik Sözleşme 1.pdf", File.ReadAllText(Path.Combine(folder, "Sözleşme 1.pdf")));

            string signed = Path.Combine(dir, "Belgeler_Signed.zip");
            string error = "";
            // The error text filled in by Zip_Files becomes the assertion message if packing
            // fails.
            Assert.True(TELRATECUtilities.Zip_Files(Directory.GetFiles(folder).ToList(), signed, ref error), error);
            using (ZipArchive zip = ZipFile.OpenRead(signed))
                Assert.Equal(names.OrderBy(n => n, StringComparer.Ordinal), zip.Entries.Select(e => e.FullName).OrderBy(n => n, StringComparer.Ordinal));

            // An entry that climbs out of the folder is refused and nothing is written outside it.
            string evil = Path.Combine(dir, "kotu.zip");
            using (ZipArchive zip = ZipFile.Open(evil, ZipArchiveMode.Create))
                using (StreamWriter w = new StreamWriter(zip.CreateEntry("../disari.txt").Open()))
                    w.Write("x");
            // Unzip returns false for this zip instead of throwing.
            Assert.False(TELRATECUtilities.Unzip(evil, Path.Combine(dir, "kotu"), ref tooLong));
            Assert.False(File.Exists(Path.Combine(dir, "disari.txt")));
        }
    }
}
