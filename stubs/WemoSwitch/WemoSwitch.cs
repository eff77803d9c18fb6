// Stand-in for a Wemo switch, a device that is not here. It listens for SSDP on
// 239.255.255.250:1900 and answers each M-SEARCH for urn:Belkin:service:basicevent:1 with a
// unicast "HTTP/1.1 200 OK" holding LOCATION (http://127.0.0.1:PORT/setup.xml), 01-NLS and USN
// lines. It serves nothing on PORT. Usage: WemoSwitch.exe PORT (Enter or end of input stops it).
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace WemoSwitch
{
    /// <summary>
    /// Answers SSDP searches on a background thread; closing the socket in Stop makes the blocked
    /// receive throw, which ends the loop.
    /// </summary>
    public class WemoSwitch
    {
        private readonly int iPort;
        private readonly string sUUID = Guid.NewGuid().ToString();
        private readonly Socket sock = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);

        public WemoSwitch(int port)
        {
            iPort = port;
            sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            sock.Bind(new IPEndPoint(IPAddress.Any, 1900));
            sock.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership,
                new MulticastOption(IPAddress.Parse("239.255.255.250"), IPAddress.Any));
            new Thread(Listen) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            sock.Close();
        }

        private void Listen()
        {
            byte[] buffer = new byte[4096];
            try
            {
                while (true)
                {
                    EndPoint from = new IPEndPoint(IPAddress.Any, 0);
                    int len = sock.ReceiveFrom(buffer, ref from);
                    string request = Encoding.ASCII.GetString(buffer, 0, len);
                    if (!request.StartsWith("M-SEARCH") || !request.Contains("urn:Belkin:service:basicevent:1")) continue;
                    // A real Wemo puts its own network address in LOCATION, but this stub always
                    // gives 127.0.0.1.
                    string reply = "HTTP/1.1 200 OK\r\n" +
                        "CACHE-CONTROL: max-age=86400\r\n" +
                        "LOCATION: http://127.0.0.1:" + iPort + "/setup.xml\r\n" +
                        "01-NLS: " + sUUID + "\r\n" +
                        "ST: urn:Belkin:service:basicevent:1\r\n" +
                        "USN: uuid:Socket-1_0-" + iPort + "::urn:Belkin:service:basicevent:1\r\n\r\n";
                    sock.SendTo(Encoding.ASCII.GetBytes(reply), from);
                    Console.WriteLine("Answered M-SEARCH from " + from);
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        static void Main(string[] args)
        {
            WemoSwitch wemo = new WemoSwitch(Convert.ToInt32(args[0]));
            Console.WriteLine("Wemo switch stand-in answering for port " + args[0]);
            Console.ReadLine();
            wemo.Stop();
        }
    }
}
