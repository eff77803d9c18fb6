using System;
using System.Net;

namespace tordedex
{
    // Downloads the URL given on the command line with the given TimeOut (milliseconds) and
    // prints the status the client kept and the length of the body.
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.WriteLine("usage: tordedex.Example.exe URL TIMEOUT_MS");
                return 2;
            }
            TimeoutWebClient client = new TimeoutWebClient();
            client.TimeOut = Convert.ToInt32(args[1]);
            try
            {
                byte[] body = client.DownloadData(args[0]);
                Console.WriteLine("StatusCode: " + (int)client.StatusCode + " (" + client.StatusCode + ")");
                Console.WriteLine("StatusDescription: " + client.StatusDescription);
                Console.WriteLine("Body length: " + body.Length);
                return 0;
            }
            catch (WebException e)
            {
                Console.WriteLine("WebException (" + e.Status + "): " + e.Message);
                return 1;
            }
        }
    }
}
