// Console entry of the trust-services stand-in (TSA, OCSP, CRL, CA issuers on 127.0.0.1).
// Usage: TrustServices.exe [port] [data folder]; defaults from App.config (Port, DataFolder, TsaDigests).
using System;
using System.Collections;
using System.Configuration;
using System.Threading;

namespace TrustServices
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = int.Parse(args.Length > 0 ? args[0] : ConfigurationManager.AppSettings["Port"] ?? "8089");
            string folder = args.Length > 1 ? args[1] : ConfigurationManager.AppSettings["DataFolder"] ?? "trust-data";
            TrustServer server = new TrustServer(port, folder);
            string digests = ConfigurationManager.AppSettings["TsaDigests"];
            if (!string.IsNullOrEmpty(digests))
                server.TsaAcceptedDigests = new ArrayList(digests.Split(','));
            server.Start();
            Console.WriteLine("Trust services on " + server.BaseUrl + " (TSA " + server.TsaUrl + ", OCSP " + server.OcspUrl + ")");
            Console.WriteLine("Trusted roots (DER) in " + System.IO.Path.GetFullPath(folder) + ": root.cer, subroot.cer");
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
