// Console entry of the stand-in for the solviTra server's e-signature side (see SolviTraServer.cs), with the
// TrustServices TSA in the same process. Usage: ESignatureServer.exe [port]; App.config: Port, TsaPort, DataFolder.
// Writes <DataFolder>/sample.ini (args mode) and <DataFolder>/sample.zip (zip mode) and serves until stopped.
using System;
using System.Configuration;
using System.IO;
using System.Threading;
using TrustServices;

namespace ESignatureServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = int.Parse(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Port"] ?? "8095");
            int tsaPort = int.Parse(ConfigurationManager.AppSettings["TsaPort"] ?? "8096");
            string folder = ConfigurationManager.AppSettings["DataFolder"] ?? "esign-data";

            TrustServer trust = new TrustServer(tsaPort, Path.Combine(folder, "trust"));
            trust.Start();
            SolviTraServer server = new SolviTraServer(port, folder);
            server.PrepareFiles(trust.CA);
            server.Start();
            string ini = server.WriteSampleIni(Path.Combine(folder, "sample.ini"));
            string zip = server.WriteSampleZip(Path.Combine(folder, "sample.zip"), trust.TsaUrl);

            Console.WriteLine("E-signature server stand-in on " + server.BaseUrl + " (TSA " + trust.TsaUrl + ")");
            Console.WriteLine("Files served from " + server.FilesFolder + " and " + server.DocumentsFolder + ", uploads kept in " + server.UploadsFolder);
            Console.WriteLine("Args mode ini: " + ini);
            Console.WriteLine("Zip mode zip:  " + zip);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
