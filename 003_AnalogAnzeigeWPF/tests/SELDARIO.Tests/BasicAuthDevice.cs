using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace SELDARIO.Tests
{
    /// <summary>
    /// A start page behind HTTP basic authentication on 127.0.0.1:8000 (401 without the header)
    /// that loads an image from another origin, 127.0.0.2:8001. Each request is kept as
    /// "device|foreign path Authorization" ("-" without the header).
    /// </summary>
    internal sealed class BasicAuthDevice : IDisposable
    {
        readonly HttpListener device = new HttpListener(), foreign = new HttpListener();
        readonly List<string> requests = new List<string>();

        public BasicAuthDevice()
        {
            Seldario.WaitUntilNothingListens(8000, 8443);
            Serve(device, "http://127.0.0.1:8000/", "device");
            Serve(foreign, "http://127.0.0.2:8001/", "foreign");
        }

        /// <summary>
        /// The start page was loaded with the credentials, and the image from the other origin
        /// without them.
        /// </summary>
        public void AssertOnlyTheDeviceGotTheCredentials()
        {
            string[] seen;
            lock (requests) seen = requests.ToArray();
            Assert.Contains(seen, r => r.StartsWith("device / Basic "));
            Assert.Contains("foreign /logo.png -", seen);
            Assert.DoesNotContain(seen, r => r.StartsWith("foreign") && !r.EndsWith(" -"));
        }

        void Serve(HttpListener listener, string prefix, string name)
        {
            listener.Prefixes.Add(prefix);
            listener.Start();
            Task.Run(() =>
            {
                while (true)
                {
                    HttpListenerContext c;
                    try { c = listener.GetContext(); } catch (Exception) { return; }
                    string auth = c.Request.Headers["Authorization"];
                    lock (requests) requests.Add(name + " " + c.Request.Url.AbsolutePath + " " + (auth ?? "-"));
                    bool portal = name == "device" && auth != null;
                    c.Response.StatusCode = portal ? 200 : name == "device" ? 401 : 404;
                    c.Response.ContentType = "text/html";
                    byte[] body = Encoding.UTF8.GetBytes(portal ? "<html><head><title>Device</title></head><body>Portal<img src=\"http://127.0.0.2:8001/logo.png\"></body></html>" : "<html>Denied</html>");
                    c.Response.OutputStream.Write(body, 0, body.Length);
                    c.Response.Close();
                }
            });
        }

        public void Dispose()
        {
            device.Close();
            foreign.Close();
        }
    }
}
