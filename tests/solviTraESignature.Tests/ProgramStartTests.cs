/*
 * Runs the built program under mono as its own process with an ini whose url keys are file URLs
 * into a test folder, so every download succeeds without a server. Output and error lines are
 * collected into one buffer under a lock. The test waits until form load appears in that buffer,
 * the program exits or 120 seconds pass, and kills the program if it is still running. The stack
 * trace order then shows where loading stopped, and the files show how far the downloads got.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Xunit;

namespace solviTra.ESignature.Tests
{
    public class ProgramStartTests
    {
        private static bool Printed(StringBuilder output, string text)
        {
            // The output handlers append from other threads, so reads take the same lock.
            lock (output)
                return output.ToString().Contains(text);
        }

        /// <summary>
        /// The program, started with an ini file whose downloads all succeed, stops loading when it creates
        /// TELRATECSigner: the ESYA stand-in refuses the licence, so no signer is set up.
        /// </summary>
        [Fact]
        public void TheProgramsStartStopsAtTheLicenceRefusal()
        {
            string dir = SigningPki.NewFolder("start");
            string home = Path.Combine(dir, "home");
            Directory.CreateDirectory(home);
            File.WriteAllText(Path.Combine(dir, "license.xml"), "<license/>");
            File.WriteAllText(Path.Combine(dir, "certval-policy.xml"), SigningPki.PolicyXml);
            File.WriteAllText(Path.Combine(dir, "xmlsignature-config.xml"), "<config/>");
            File.WriteAllBytes(Path.Combine(dir, "SertifikaDeposu.svt"), new byte[0]);
            // The trailing slash makes each file name join the folder's file URL directly.
            string url = new Uri(dir + "/").AbsoluteUri;
            string ini = Path.Combine(dir, "params.ini");
            File.WriteAllText(ini, "languageCode=1\r\n"
                + "url1=" + url + "license.xml\r\n"
                + "url2=" + url + "certval-policy.xml\r\n"
                + "url5=" + url + "RootCertificates.zip&MD5=00\r\n"
                + "url6=" + url + "SertifikaDeposu.svt\r\n"
                + "SertDeposuTxtFilePath=sertifikadeposu.txt\r\n"
                + "url7=" + url + "xmlsignature-config.xml\r\n"
                + "url8=" + url + "certval-policy.xml\r\n"
                + "ISFINANCIALSEAL=false\r\n");

            // The exe and ini paths are quoted so paths with spaces stay one argument each.
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "solviTraESignature.exe") + "\" \"" + ini + "\"");
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            start.RedirectStandardError = true;
            // HOME points at an empty folder, so the store folder .sertifikadeposu is created
            // there, where the test looks for it.
            start.EnvironmentVariables["HOME"] = home;
            StringBuilder output = new StringBuilder();
            using (Process program = Process.Start(start))
            {
                program.OutputDataReceived += (s, e) => { lock (output) output.AppendLine(e.Data); };
                program.ErrorDataReceived += (s, e) => { lock (output) output.AppendLine(e.Data); };
                // Reading starts only after both handlers are attached, so no early lines are
                // lost.
                program.BeginOutputReadLine();
                program.BeginErrorReadLine();
                // The refusal ends the form's Load; the window that stays open is closed here.
                Stopwatch wait = Stopwatch.StartNew();
                // The loop polls every 200 ms; the 120-second limit keeps a hung start from
                // blocking the run.
                while (!Printed(output, "frmSignature_Load") && !program.HasExited && wait.Elapsed.TotalSeconds < 120)
                    System.Threading.Thread.Sleep(200);
                if (!program.HasExited)
                    program.Kill();
            }

            string text;
            lock (output)
                text = output.ToString();
            Assert.Contains("LicenseUtil.setLicenseXml", text);
            // A .NET stack trace lists the innermost frame first, so this order shows
            // Load_INI_Settings called the TELRATECSigner constructor, which called setLicenseXml.
            Assert.True(text.IndexOf("LicenseUtil.setLicenseXml") < text.IndexOf("TELRATECSigner..ctor"), text);
            Assert.True(text.IndexOf("TELRATECSigner..ctor") < text.IndexOf("frmSignature.Load_INI_Settings"), text);
            Assert.True(File.Exists(Path.Combine(home, ".sertifikadeposu", "certval-policy_xml")), text);
            // No .rst file shows that loading stopped before any signing result was written.
            Assert.False(File.Exists(ini + ".rst"));
        }
    }
}
