/*
 * Finds Belkin basicevent devices on the local network with SSDP and keeps one record per IP
 * address. StartSSDP clears the list and runs SSDPQuery on a new thread. SSDPQuery calls SendSSDP
 * repeatedly, and each call multicasts an M-SEARCH, collects replies for 3 seconds and passes the
 * text to ProcessSSDPdata. ProcessSSDPdata splits that text into responses, extracts address,
 * port, NLS and UUID, and stores each through AddDeviceToList. The getters read WemoList on the
 * caller's thread while the discovery thread replaces or appends entries, and StopSSDP only raises
 * a flag that the loops poll.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Text;
using System.Text.RegularExpressions;

namespace prilator
{
    public class WemoSSDP : IPrilaTor
    {
        /// <summary>
        /// Polled by both wait loops in the discovery thread, so setting it ends the current wait
        /// within about 10 ms.
        /// </summary>
        private bool bShutdown = false;

        private IList<WemoDevice> WemoList = new List<WemoDevice>();
        private Thread SSDPthread;

        /// <summary>
        /// Exact string comparison on the address; returns 0 when no device with that IP has been
        /// recorded.
        /// </summary>
        public int GetWemoPort(string sIP)
        {
            for (int i = 0; i < WemoList.Count; i++)
            {
                if (WemoList[i].sIP == sIP) { return WemoList[i].iPort; }
            }
            return 0;
        }
        public string GetWemoSSDPret(string sIP)
        {
            for (int i = 0; i < WemoList.Count; i++)
            {
                if (WemoList[i].sIP == sIP) { return WemoList[i].sSSDPret; }
            }
            return String.Empty;
        }
        /// <summary>
        /// Each stored raw response is followed by a blank line; with no devices the result is
        /// empty.
        /// </summary>
        public string GetWemoSSDPall()
        {
            StringBuilder sret = new StringBuilder();
            for (int i=0; i<WemoList.Count; i++)
            {
                sret.Append(WemoList[i].sSSDPret + "\r\n\r\n");
            }
            return sret.ToString();
        }
        /// <summary>
        /// Returns 1 if a discovery thread is still running, otherwise 0 after starting a fresh
        /// one.
        /// </summary>
        public Int16 StartSSDP()
        {
            try
            {
                if (SSDPthread != null)
                {
                    if (SSDPthread.IsAlive) {
                        return 1; //logic error - already started
                    }
                }
            }
            catch (Exception) {
            }
            // A restart discards everything found by the previous run.
            WemoList.Clear();
            bShutdown = false;
            SSDPthread = new Thread(new ThreadStart(SSDPQuery));
            SSDPthread.Start();
            return 0;
        }
        /// <summary>
        /// Returns at once without waiting for the thread to finish.
        /// </summary>
        public Int16 StopSSDP()
        {
            bShutdown = true;
            return 0;
        }
        internal void SSDPQuery()
        {
            int iSSDPfreq = 0;
            // Ticks are 100 ns, so 50,000,000 ticks is 5 s.
            Int64 ilongtimeout = 50000000;  //5s
            while (!bShutdown)
            {
                // A search that fails (no network, no multicast) does not end the thread; the next
                // one comes at the usual time.
                try { SendSSDP(); }
                catch (Exception) { }
                // The first five searches are each followed by a 5 s wait; from the sixth search
                // on the wait becomes 60 s, on top of the 3 s spent listening inside SendSSDP.
                if (iSSDPfreq < 5) { iSSDPfreq++; }
                else {
                    ilongtimeout = 600000000;  //60 s
                }
                Int64 itime = System.DateTime.UtcNow.Ticks;
                // Math.Abs makes a backwards clock jump end the wait instead of extending it.
                while ((Math.Abs(System.DateTime.UtcNow.Ticks - itime) < ilongtimeout) && !bShutdown)
                {
                    Thread.Sleep(10);
                }
            }
        }
        internal void SendSSDP()
        {
            String toSend =
            "M-SEARCH * HTTP/1.1\r\n" +
            "ST: urn:Belkin:service:basicevent:1\r\n" +
            "MX: 3\r\n" +
            "MAN: \"ssdp:discover\"\r\n" +
            "HOST: 239.255.255.250:1900\r\n\r\n";

            // Port 0 lets the OS choose an ephemeral port, and devices answer by unicast to that
            // port.
            IPEndPoint localEP = new IPEndPoint(IPAddress.Any, 0);
            IPEndPoint multicastEP = new IPEndPoint(IPAddress.Parse("239.255.255.250"), 1900);
            StringBuilder sreceived = new StringBuilder();
            byte[] receivedone = new byte[64000];
            int ilength = 0; 
            Int64 itime = 0;

            Socket s = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
            try
            {
                s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                s.Bind(localEP);
                s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, new MulticastOption(multicastEP.Address, IPAddress.Any));
                s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, 10);
                s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastLoopback, true);

                s.SendTo(Encoding.UTF8.GetBytes(toSend), SocketFlags.None, multicastEP);
                itime = System.DateTime.UtcNow.Ticks;
                // 30,000,000 ticks is 3 s, matching MX: 3, the longest delay a device may take
                // before replying; the loop polls Available without sleeping.
                while (Math.Abs(System.DateTime.UtcNow.Ticks - itime) < 30000000 && !bShutdown)
                {
                    if (s.Available > 0)
                    {
                        ilength = s.Receive(receivedone, SocketFlags.None);
                        if (ilength > 0)
                        {
                            // Datagrams are concatenated, and ProcessSSDPdata recovers the
                            // boundaries from the blank line that ends each response.
                            sreceived.Append(Encoding.UTF8.GetString(receivedone, 0, ilength));
                        }
                    }
                }
            }
            finally
            {
                s.Close();
            }

            ProcessSSDPdata(sreceived.ToString());
        }
        internal void ProcessSSDPdata(string ssdpdata)
        {
            Int32 istartpos = 0, iendpos =0;

            while(true) { 
                // Text after the last \r\n\r\n has no terminator and is dropped.
                iendpos = ssdpdata.IndexOf("\r\n\r\n", istartpos);
                if(iendpos < 0) { break; }
                WemoDevice wemo = new WemoDevice();
                wemo.sSSDPret = ssdpdata.Substring(istartpos, iendpos - istartpos);
                istartpos = iendpos + 4;
                try
                {
                    Match match = Regex.Match(wemo.sSSDPret,
                    @"^HTTP/1.1 200 OK\r[\s\S]*\nLOCATION:.*//(.*?):(.*?)/.*", RegexOptions.Multiline);
                    wemo.sIP = match.Groups[1].Value;
                    wemo.iPort = Convert.ToInt32(match.Groups[2].Value);
                }
                catch (Exception) {
                    continue;
                }
                try
                {
                    // NLS is optional; without a match it stays empty.
                    Match match = Regex.Match(wemo.sSSDPret,
                    @"^HTTP/1.1 200 OK\r[\s\S]*\n01-NLS:(.*?)\r.*", RegexOptions.Multiline);
                    wemo.sNLS = match.Groups[1].Value.Trim();
                }
                catch (Exception) { }
                try
                {
                    // Takes the text after "uuid:" up to the first "::" on the USN line.
                    Match match = Regex.Match(wemo.sSSDPret,
                    @"HTTP/1.1 200 OK\r[\s\S]*\nUSN:.*uuid:(.*?)::.*", RegexOptions.Multiline);
                    wemo.sUUID = match.Groups[1].Value.Trim();
                }
                catch (Exception)
                {
                }
                AddDeviceToList(wemo);
            }
        }
        /// <summary>
        /// The list is keyed by IP, so a later response from the same address replaces the earlier
        /// record.
        /// </summary>
        internal void AddDeviceToList(WemoDevice wemodevice)
        {
            for (int i  = 0; i < WemoList.Count; i++)
            {
                if (WemoList[i].sIP == wemodevice.sIP)
                {
                    WemoList[i] = wemodevice;
                    return;
                }
            }
            WemoList.Add(wemodevice);
        }
    }
    internal class WemoDevice
    {
        public string sIP=String.Empty;
        public Int32 iPort;
        public string sUUID = String.Empty;
        public string sNLS = String.Empty;

        public string sSSDPret = String.Empty;

    }
    public interface IPrilaTor
    {
        Int32 GetWemoPort(string sIP);
        string GetWemoSSDPret(string sIP);

        string GetWemoSSDPall();
        Int16 StartSSDP();
        Int16 StopSSDP();
    }
}
