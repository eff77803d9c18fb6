/*
 * Checks TimeoutWebClient against local servers. Serve runs an HttpListener on a free loopback
 * port, with a background thread that answers a set number of requests. A TcpListener that never
 * answers gives a silent server. The tests expect a failed download to keep the status of the last
 * successful one, and TimeOut to end a silent request with WebExceptionStatus.Timeout near the
 * time set.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Xunit;

namespace tordedex.Tests
{
    public class TimeoutWebClientTests
    {
        /// <summary>
        /// Binding port 0 lets the OS choose an unused port; the listener is then released so the
        /// HttpListener in Serve can take that port.
        /// </summary>
        static int FreePort()
        {
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        // Serves /ok with 200 and a body, anything else with 404, for the given number of requests.
        static string Serve(int requests)
        {
            string prefix = "http://127.0.0.1:" + FreePort() + "/";
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            new System.Threading.Thread(() =>
            {
                for (int i = 0; i < requests; i++)
                {
                    HttpListenerContext ctx = listener.GetContext();
                    byte[] body = Encoding.ASCII.GetBytes("hello body");
                    // Only the path decides the status: prefix + "ok" gives "/ok" and 200, while
                    // prefix + "missing" gives 404 with the same body.
                    ctx.Response.StatusCode = ctx.Request.Url.AbsolutePath == "/ok" ? 200 : 404;
                    ctx.Response.ContentLength64 = body.Length;
                    ctx.Response.OutputStream.Write(body, 0, body.Length);
                    ctx.Response.Close();
                }
                listener.Stop();
            }) { IsBackground = true }.Start();
            return prefix;
        }

        [Fact]
        public void DownloadSetsStatus_AndErrorStatusKeepsLastSuccess()
        {
            string prefix = Serve(2);
            TimeoutWebClient client = new TimeoutWebClient();
            Assert.Equal("hello body", client.DownloadString(prefix + "ok"));
            Assert.Equal(HttpStatusCode.OK, client.StatusCode);
            Assert.Equal("OK", client.StatusDescription);

            WebException e = Assert.Throws<WebException>(() => client.DownloadString(prefix + "missing"));
            Assert.Equal(HttpStatusCode.NotFound, ((HttpWebResponse)e.Response).StatusCode);
            // The 404 leaves the 200 and "OK" of the earlier download in place.
            Assert.Equal(HttpStatusCode.OK, client.StatusCode);
            Assert.Equal("OK", client.StatusDescription);
        }

        [Fact]
        public void SilentServerTimesOut()
        {
            // This listener is started but never accepts or answers, so no HTTP response ever
            // comes and only the client's timeout can end the request.
            TcpListener silent = new TcpListener(IPAddress.Loopback, 0);
            silent.Start();
            try
            {
                TimeoutWebClient client = new TimeoutWebClient();
                client.TimeOut = 1000;
                DateTime start = DateTime.UtcNow;
                WebException e = Assert.Throws<WebException>(() =>
                    client.DownloadString("http://127.0.0.1:" + ((IPEndPoint)silent.LocalEndpoint).Port + "/"));
                Assert.Equal(WebExceptionStatus.Timeout, e.Status);
                double waited = (DateTime.UtcNow - start).TotalMilliseconds;
                // The request must end near the 1000 ms set, far sooner than HttpWebRequest's
                // default of 100000 ms, with slack for slow machines.
                Assert.InRange(waited, 900, 8000);
            }
            finally { silent.Stop(); }
        }
    }
}
