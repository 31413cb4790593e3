// Stand-in for the outside trust services the signature library talks to: an RFC 3161 timestamp
// authority (HTTP POST, application/timestamp-query), an RFC 6960 OCSP responder (HTTP POST,
// application/ocsp-request), CRL distribution points (GET /crl/root.crl, /crl/subroot.crl) and
// CA-issuer addresses (GET /ca/root.cer, /ca/subroot.cer), all on 127.0.0.1, answered from the
// test CA of TestCA.cs.
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Ocsp;
using X509Extensions = Org.BouncyCastle.Asn1.X509.X509Extensions;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Ocsp;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tsp;
using Org.BouncyCastle.X509;
using Org.BouncyCastle.X509.Store;

namespace TrustServices
{
    /// <summary>
    /// Starts and stops the trust services on http://127.0.0.1:port/. Usable in process:
    /// <code>var ts = new TrustServer(0); ts.Start(); ... ts.CA.IssueCertificate(...); ts.TsaUrl; ts.Stop();</code>
    /// Port 0 takes a free port.
    /// </summary>
    public class TrustServer : IDisposable
    {
        private static readonly SecureRandom random = new SecureRandom();
        private HttpListener listener;
        private Thread thread;
        private long tsaSerial;

        public int Port { get; private set; }
        public TestCA CA { get; private set; }
        /// <summary>Digest algorithms (names or OIDs) the TSA accepts; other requests are refused.</summary>
        public IList TsaAcceptedDigests { get; set; }

        public TrustServer(int port, string dataFolder = null)
        {
            Port = port != 0 ? port : FreePort();
            CA = new TestCA(BaseUrl, dataFolder);
            TsaAcceptedDigests = new ArrayList { TspAlgorithms.Sha224, TspAlgorithms.Sha256, TspAlgorithms.Sha384, TspAlgorithms.Sha512 };
            tsaSerial = DateTime.UtcNow.Ticks;
        }

        public string BaseUrl { get { return "http://127.0.0.1:" + Port + "/"; } }
        public string TsaUrl { get { return CA.TsaUrl; } }
        public string OcspUrl { get { return CA.OcspUrl; } }

        private static int FreePort()
        {
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Start()
        {
            listener = new HttpListener();
            listener.Prefixes.Add(BaseUrl);
            listener.Start();
            thread = new Thread(Loop) { IsBackground = true, Name = "TrustServer" };
            thread.Start();
        }

        public void Stop()
        {
            if (listener == null) return;
            listener.Close();
            listener = null;
        }

        public void Dispose()
        {
            Stop();
        }

        private void Loop()
        {
            HttpListener l = listener;
            while (l != null && l.IsListening)
            {
                HttpListenerContext ctx;
                try
                {
                    ctx = l.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
        }

        private void Handle(HttpListenerContext ctx)
        {
            try
            {
                string path = ctx.Request.Url.AbsolutePath;
                string contentType = ctx.Request.ContentType ?? "";
                byte[] body = null;
                using (MemoryStream ms = new MemoryStream())
                {
                    ctx.Request.InputStream.CopyTo(ms);
                    body = ms.ToArray();
                }
                if (ctx.Request.HttpMethod == "POST" && contentType.StartsWith("application/timestamp-query"))
                    Reply(ctx, 200, "application/timestamp-reply", Timestamp(body));
                else if (ctx.Request.HttpMethod == "POST" && contentType.StartsWith("application/ocsp-request"))
                    Reply(ctx, 200, "application/ocsp-response", Ocsp(body));
                else if (ctx.Request.HttpMethod == "GET" && path.StartsWith("/crl/") && path.EndsWith(".crl"))
                    ReplyOrNotFound(ctx, "application/pkix-crl", CA.Crl(path.Substring(5, path.Length - 9)));
                else if (ctx.Request.HttpMethod == "GET" && path == "/ca/root.cer")
                    Reply(ctx, 200, "application/pkix-cert", CA.Root.Certificate.GetEncoded());
                else if (ctx.Request.HttpMethod == "GET" && path == "/ca/subroot.cer")
                    Reply(ctx, 200, "application/pkix-cert", CA.SubRoot.Certificate.GetEncoded());
                else
                    Reply(ctx, 404, "text/plain", new byte[0]);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e);
                try { Reply(ctx, 500, "text/plain", new byte[0]); } catch (Exception) { }
            }
        }

        private static void ReplyOrNotFound(HttpListenerContext ctx, string contentType, byte[] data)
        {
            if (data == null) Reply(ctx, 404, "text/plain", new byte[0]);
            else Reply(ctx, 200, contentType, data);
        }

        private static void Reply(HttpListenerContext ctx, int status, string contentType, byte[] data)
        {
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = contentType;
            ctx.Response.ContentLength64 = data.Length;
            ctx.Response.OutputStream.Write(data, 0, data.Length);
            ctx.Response.Close();
        }

        /// <summary>TimeStampReq → TimeStampResp, signed by the TSA certificate, which is always put in the token.</summary>
        private byte[] Timestamp(byte[] body)
        {
            TimeStampTokenGenerator tokenGen = new TimeStampTokenGenerator(CA.Tsa.PrivateKey, CA.Tsa.Certificate, TspAlgorithms.Sha256, "1.3.6.1.4.1.99999.1.1");
            tokenGen.SetCertificates(X509StoreFactory.Create("Certificate/Collection",
                new X509CollectionStoreParameters(new[] { CA.Tsa.Certificate })));
            ArrayList accepted = new ArrayList();
            foreach (string d in TsaAcceptedDigests)
                accepted.Add(d.Contains(".") ? d : DigestUtilities.GetObjectIdentifier(d).Id);
            TimeStampResponseGenerator respGen = new TimeStampResponseGenerator(tokenGen, accepted);
            TimeStampRequest request;
            try
            {
                request = new TimeStampRequest(body);
            }
            catch (Exception)
            {
                return respGen.GenerateFailResponse(Org.BouncyCastle.Asn1.Cmp.PkiStatus.Rejection,
                    Org.BouncyCastle.Asn1.Cmp.PkiFailureInfo.BadDataFormat, "bad request").GetEncoded();
            }
            // The token carries the TSA certificate whether or not the request asks for it.
            TimeStampRequestGenerator rg = new TimeStampRequestGenerator();
            rg.SetCertReq(true);
            if (request.ReqPolicy != null) rg.SetReqPolicy(request.ReqPolicy);
            TimeStampRequest withCert = rg.Generate(request.MessageImprintAlgOid, request.GetMessageImprintDigest(), request.Nonce);
            BigInteger serial = BigInteger.ValueOf(Interlocked.Increment(ref tsaSerial));
            return respGen.Generate(withCert, serial, DateTime.UtcNow).GetEncoded();
        }

        /// <summary>OCSPRequest → OCSPResponse answered from the revocation list of the CA that issued
        /// each certificate, signed by that CA's responder certificate.</summary>
        private byte[] Ocsp(byte[] body)
        {
            OCSPRespGenerator outer = new OCSPRespGenerator();
            OcspReq req;
            try
            {
                req = new OcspReq(body);
            }
            catch (Exception)
            {
                return outer.Generate(OCSPRespGenerator.MalformedRequest, null).GetEncoded();
            }
            Req[] list = req.GetRequestList();
            if (list.Length == 0)
                return outer.Generate(OCSPRespGenerator.MalformedRequest, null).GetEncoded();

            IssuedCertificate ca = null, responder = null;
            CertificateID first = list[0].GetCertID();
            if (first.MatchesIssuer(CA.SubRoot.Certificate)) { ca = CA.SubRoot; responder = CA.SubRootOcspResponder; }
            else if (first.MatchesIssuer(CA.Root.Certificate)) { ca = CA.Root; responder = CA.RootOcspResponder; }
            if (ca == null)
                return outer.Generate(OCSPRespGenerator.Unauthorized, null).GetEncoded();

            DateTime now = DateTime.UtcNow;
            BasicOcspRespGenerator gen = new BasicOcspRespGenerator(new RespID(responder.Certificate.SubjectDN));
            foreach (Req r in list)
            {
                CertificateID id = r.GetCertID();
                CertificateStatus status = CertificateStatus.Good;
                if (!id.MatchesIssuer(ca.Certificate))
                    status = new UnknownStatus();
                else
                {
                    DateTime? revokedAt = CA.RevocationTime(ca.Certificate.SubjectDN, id.SerialNumber);
                    // Revoked certificates are always reported with reason keyCompromise, a fixed
                    // value. A real CA's OCSP responder reports the reason recorded at revocation.
                    if (revokedAt.HasValue)
                        status = new RevokedStatus(revokedAt.Value, Org.BouncyCastle.Asn1.X509.CrlReason.KeyCompromise);
                }
                gen.AddResponse(id, status, now, now.AddDays(1), null);
            }
            X509Extensions reqExt = req.RequestExtensions;
            if (reqExt != null && reqExt.GetExtension(OcspObjectIdentifiers.PkixOcspNonce) != null)
            {
                gen.SetResponseExtensions(new X509Extensions((IDictionary)new Hashtable
                {
                    { OcspObjectIdentifiers.PkixOcspNonce, reqExt.GetExtension(OcspObjectIdentifiers.PkixOcspNonce) }
                }));
            }
            BasicOcspResp basic = gen.Generate("SHA256WITHRSA", responder.PrivateKey, new[] { responder.Certificate }, now);
            return outer.Generate(OCSPRespGenerator.Successful, basic).GetEncoded();
        }
    }
}
