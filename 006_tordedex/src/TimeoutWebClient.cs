/*
 * Extends WebClient so each request it creates uses a settable timeout, and records the status
 * code and description of the latest HTTP response in public properties.
 */
using System;
using System.Net;

namespace tordedex
{
    public class TimeoutWebClient : WebClient
    {
        /// <summary>
        /// Milliseconds; the default 10000 is 10 seconds.
        /// </summary>
        private int _timeOut = 10000;
    
        public int TimeOut
        {
            get { return _timeOut; }
            set { _timeOut = value; }
        }

        // HTTP status code
        public HttpStatusCode StatusCode
        { get; set; }

        public string StatusDescription
        { get; set; }

        protected override WebRequest GetWebRequest(Uri address)
        {
            WebRequest req = base.GetWebRequest(address);
            // Timeout = milliseconds
            req.Timeout = _timeOut;
            return req;
        }

        protected override WebResponse GetWebResponse(WebRequest request)
        {
                // If this throws, the status properties keep their earlier values.
                WebResponse resp = base.GetWebResponse(request);
                HttpWebResponse hresp = resp as HttpWebResponse;
                // Non-HTTP responses, such as file URIs, leave the status properties unchanged.
                if (hresp != null)
                {
                    StatusCode = hresp.StatusCode;
                    StatusDescription = hresp.StatusDescription;
                }
                return resp;
        }

    }
}
