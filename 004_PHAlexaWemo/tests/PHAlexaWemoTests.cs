/*
 * Runs the plug-in in the example host, in its own process, against a generated INI of three
 * devices, and checks it only from outside. The checks cover the lines the host prints, the
 * answers to commands, the unicast replies to SSDP M-SEARCH on the multicast address, and HTTP and
 * SOAP exchanges with each device's port. Each test starts its own host, and disposing of it ends
 * input so Disable and Close run before later asserts read the output.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using PowerHome.Tests;
using Xunit;

namespace PH_AlexaWemo.Tests
{
    public class PHAlexaWemoTests
    {
        /// <summary>
        /// Start and Port1 come from FreePort once, when the class loads. Devices 2 and 3 have no
        /// port key, and the tests expect them on Start + 1 and Start + 2, named here Port2 and
        /// Port3.
        /// </summary>
        static readonly int Start = PowerHomeRun.FreePort(), Port1 = PowerHomeRun.FreePort(), Port2 = Start + 1, Port3 = Start + 2;

        // Three devices: a socket (on 2, off 3 = 2 + pitrigger, status X10 device), a dimmer on
        // startingport + 1 (on 4, off 8) and a socket on startingport + 2 (on 7 = 6 + pitrigger).
        static string Ini(int debug, string upnpDevices = "", string upnpIP = "0.0.0.0")
        {
            // Empty upnpdevices lets every device answer searches. Device 2 has no status action,
            // so its status action type reads back as 0. Device 3 has a quote in its name and only
            // an on action, which is what the escaping and status checks rely on.
            return "[Setup]\ndevicecount=3\nstartingport=" + Start + "\nupnpserverip=" + upnpIP +
                "\nupnpdevices=" + upnpDevices + "\ndebug=" + debug +
                "\n[device_1]\nname=Kitchen Light\nIP=127.0.0.1\nport=" + Port1 + "\ndevicetype=0" +
                "\nactionon=X10+A1+ON\nactionontype=2\nactionoff=X10+A1+OFF\nactionofftype=3" +
                "\nactionstatus=X10+A1+\nactionstatustype=2" +
                "\n[device_2]\nname=Living Room\nIP=127.0.0.1\ndevicetype=1" +
                "\nactionon=LIVING ON\nactionontype=4\nactionoff=ph_setglobal_s('L','OFF')\nactionofftype=8" +
                "\n[device_3]\nname=Bob's Fan\nIP=127.0.0.1\nactionon=FAN\nactionontype=7\n";
        }

        // One HTTP exchange; the plug-in closes the connection after its answer.
        static string Http(int port, string request)
        {
            // ReadToEnd returns only when the plug-in closes the connection; the 5 s receive
            // timeout bounds the wait if it never does.
            using (TcpClient client = new TcpClient("127.0.0.1", port))
            {
                byte[] bytes = Encoding.ASCII.GetBytes(request);
                client.GetStream().Write(bytes, 0, bytes.Length);
                client.ReceiveTimeout = 5000;
                return new StreamReader(client.GetStream()).ReadToEnd();
            }
        }

        static string Soap(int port, string action, int state)
        {
            // Content-Length is taken from the string length, which equals the byte count because
            // the body is sent as ASCII.
            string body = "<u:" + action + " xmlns:u=\"urn:Belkin:service:basicevent:1\"><BinaryState>" + state + "</BinaryState></u:" + action + ">";
            return Http(port, "POST /upnp/control/basicevent1 HTTP/1.1\r\nSOAPACTION: \"urn:Belkin:service:basicevent:1#" + action +
                "\"\r\nContent-Length: " + body.Length + "\r\n\r\n" + body);
        }

        // The unicast replies to one M-SEARCH.
        static string[] MSearch(string st, string man = "MAN: \"ssdp:discover\"\r\n")
        {
            // Binding to a loopback ephemeral port gives the plug-in an address to send its
            // unicast replies to.
            using (UdpClient udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                byte[] request = Encoding.ASCII.GetBytes("M-SEARCH * HTTP/1.1\r\nHOST: 239.255.255.250:1900\r\n" + man + "MX: 1\r\nST: " + st + "\r\n\r\n");
                udp.Send(request, request.Length, new IPEndPoint(IPAddress.Parse("239.255.255.250"), 1900));
                // Receive throws SocketException after 1.5 s of silence, which ends the loop
                // below. Every reply arriving in that window is returned, in arrival order.
                udp.Client.ReceiveTimeout = 1500;
                var replies = new System.Collections.Generic.List<string>();
                try
                {
                    while (true)
                    {
                        IPEndPoint from = null;
                        replies.Add(Encoding.ASCII.GetString(udp.Receive(ref from)));
                    }
                }
                catch (SocketException) { }
                return replies.ToArray();
            }
        }

        [Fact]
        public void InitData_Commands_AndCloseClosesEverySocket()
        {
            string output;
            // Debug level 1 makes the plug-in report its successful steps as 255 triggers, which
            // the waits below look for.
            PowerHomeRun ph = new PowerHomeRun("PHAlexaWemo.Example.exe", Ini(1));
            using (ph)
            {
                // Status reads 1 once Enable has returned 0.
                ph.WaitFor("PHPI_InitData: 0\nPHPI_Enable: 0\nPHPI_Status: 1\n");
                ph.WaitFor("Device Count: 3\nLocal IP: 127.0.0.1\nStarting Port: " + Start + "\nUPNP Listener IP: 0.0.0.0\nDebug: 1");
                ph.WaitFor("PowerHome 1003: ph_pitrigger('ALEXAWEMO',255,1,0,0,0,'Successfully created HTTP server on 127.0.0.1:" + Port2 + " for device 2','')");
                ph.WaitFor("'Successfully created UPNP Multicast listener socket on 0.0.0.0:1900'");
                // Command returns the number of output lines seen so far, so a later WaitFor can
                // search only what this command printed.
                int answer = ph.Command("0,0,0,,");
                ph.WaitFor("*Device 3*\nDevice Name: Bob's Fan\nDevice IP: 127.0.0.1\nDevice Port: " + Port3 + "\nDevice Type: Socket");
                ph.WaitFor("*Device 1*\nDevice Name: Kitchen Light\nDevice IP: 127.0.0.1\nDevice Port: " + Port1);
                answer = ph.Command("0,2,0,,");
                // Waiting from answer skips the full listing printed by 0,0,0, so this match can
                // only come from the 0,2,0 answer.
                ph.WaitFor("Device Type: Dimmer\nDevice UUID: ", answer);
                ph.WaitFor("Device On Action Type: 4\nDevice Off Action Type: 8\nDevice Status Action Type: 0\nDevice On Action: LIVING ON\nDevice Off Action: ph_setglobal_s('L','OFF')");
                // Device numbers run from 1 to devicecount, so 4 is rejected with the valid range.
                Assert.Equal("Invalid Device number requested. Valid Device Numbers are from 1 to 3", ph.Ask("0,4,0,,"));
                Assert.Equal("Not Supported", ph.Ask("5,0,0,,"));
                // The debug trigger for an answered setup.xml escapes the quote in the name.
                Http(Port3, "GET /setup.xml HTTP/1.1\r\n\r\n");
                ph.WaitFor("<friendlyName>Bob~h7E~h27s Fan</friendlyName>");
                output = ph.Output;
            }
            // Device 2's header appears exactly twice: once in the full listing and once in the
            // single-device answer.
            Assert.Equal(2, output.Split(new[] { "*Device 2*" }, StringSplitOptions.None).Length - 1);
            // A 256 trigger would mean an error was reported; a successful run has none.
            Assert.DoesNotContain(",256,", output);
            // End of input: PHPI_Disable, then PHPI_Close closes the listeners.
            Assert.Contains("PHPI_Disable: 0\nPHPI_Status: 0\nPHPI_Close: 0\n", ph.Output);
            // Each connect throws because Close shut every device listener after the host's input
            // ended.
            foreach (int port in new[] { Port1, Port2, Port3 }) Assert.Throws<SocketException>(() => new TcpClient("127.0.0.1", port));
        }

        [Fact]
        public void InitData_PortTakenGives1_BadUpnpAddressGives2()
        {
            // Occupying Port1 first makes device 1's listener fail to bind, so InitData stops and
            // returns 1.
            TcpListener taken = new TcpListener(IPAddress.Loopback, Port1);
            taken.Start();
            try
            {
                PowerHomeRun ph = new PowerHomeRun("PHAlexaWemo.Example.exe", Ini(0));
                using (ph)
                {
                    ph.WaitFor("PHPI_InitData: 1");
                    // At debug 0 no trigger is printed at all, neither success nor error.
                    Assert.DoesNotContain("PowerHome 1003", ph.Output);
                }
                // Close passes over the devices InitData did not reach.
                Assert.Contains("PHPI_Close: 0\n", ph.Output);
            }
            finally { taken.Stop(); }
            // An unparseable UPnP listener address makes InitData return 2. At debug 2 the 256
            // error trigger is printed, but no 255 success trigger.
            using (PowerHomeRun ph = new PowerHomeRun("PHAlexaWemo.Example.exe", Ini(2, "", "not-an-address")))
            {
                ph.WaitFor("PHPI_InitData: 2");
                ph.WaitFor("ph_pitrigger('ALEXAWEMO',256,3,0,0,0,'Error initializing UPNP Multicast listener socket on not-an-address:1900'");
                Assert.DoesNotContain(",255,", ph.Output);
            }
        }

        [Fact]
        public void MSearch_OneReplyPerDevice_AndUpnpDevicesFilter()
        {
            using (PowerHomeRun ph = new PowerHomeRun("PHAlexaWemo.Example.exe", Ini(0)))
            {
                // Each of these three search targets is answered once per device. The replies come
                // in device order, so replies[0] is device 1 and replies[1] is device 2.
                foreach (string st in new[] { "ssdp:all", "upnp:rootdevice", "urn:Belkin:device:**" })
                {
                    string[] replies = MSearch(st);
                    Assert.Equal(3, replies.Length);
                    Assert.StartsWith("HTTP/1.1 200 OK\r\n", replies[0]);
                    Assert.Contains("LOCATION: http://127.0.0.1:" + Port1 + "/setup.xml\r\n", replies[0]);
                    Assert.Contains("LOCATION: http://127.0.0.1:" + Port2 + "/setup.xml\r\n", replies[1]);
                    // The reply echoes the search target in ST, and the dimmer's USN starts with
                    // the Dimmer-1_0- prefix.
                    Assert.Contains("ST: " + st + "\r\nUSN: uuid:Dimmer-1_0-", replies[1]);
                }
                // A service-level search target gets no reply.
                Assert.Empty(MSearch("urn:Belkin:service:basicevent:1"));
                // Passing an empty man string leaves the MAN header out of the request entirely.
                Assert.Empty(MSearch("ssdp:all", ""));
            }
            // upnpdevices "1,3" limits the answers to devices 1 and 3, so the second of the two
            // replies comes from Port3.
            using (PowerHomeRun ph = new PowerHomeRun("PHAlexaWemo.Example.exe", Ini(0, "1,3")))
            {
                string[] replies = MSearch("ssdp:all");
                Assert.Equal(2, replies.Length);
                Assert.Contains(":" + Port3 + "/setup.xml", replies[1]);
            }
        }

        [Fact]
        public void HttpDescriptions_AndUnknownRequest()
        {
            using (PowerHomeRun ph = new PowerHomeRun("PHAlexaWemo.Example.exe", Ini(0)))
            {
                // Clients that reset their connection at once do not stop the device's server.
                for (int i = 0; i < 3; i++)
                {
                    TcpClient reset = new TcpClient("127.0.0.1", Port2);
                    // Linger on with a zero timeout makes Close send a reset instead of a normal
                    // shutdown. The loop does this three times before the real request, to show
                    // the listener keeps accepting afterwards.
                    reset.LingerState = new LingerOption(true, 0);
                    reset.Close();
                }
                string setup = Http(Port2, "GET /setup.xml HTTP/1.1\r\nHost: x\r\n\r\n");
                Assert.StartsWith("HTTP/1.1 200 OK\r\n", setup);
                Assert.Contains("<deviceType>urn:Belkin:device:dimmer:1</deviceType>\r\n<friendlyName>Living Room</friendlyName>", setup);
                // Takes the serial from the 0,2,0 output: the text after "Device Serial: " up to
                // the end of that line.
                string serial = ph.WaitFor("Device Serial: ", ph.Command("0,2,0,,")).Split(new[] { "Device Serial: " }, StringSplitOptions.None)[1].Split('\n')[0];
                // The same serial appears both as serialNumber and inside the dimmer's UDN.
                Assert.Contains("<serialNumber>" + serial + "</serialNumber>\r\n<UDN>uuid:Dimmer-1_0-" + serial + "</UDN>", setup);
                Assert.Contains("<deviceType>urn:Belkin:device:controllee:1</deviceType>", Http(Port1, "GET /setup.xml HTTP/1.1\r\n\r\n"));
                Assert.Contains("<name>GetBinaryState</name>", Http(Port1, "GET /eventservice.xml HTTP/1.1\r\n\r\n"));
                Assert.Contains("<name>GetMetaInfo</name>", Http(Port1, "GET /metainfoservice.xml HTTP/1.1\r\n\r\n"));
                // Unknown paths get a 404 status code, with the reason phrase still "OK".
                Assert.StartsWith("HTTP/1.1 404 OK\r\n", Http(Port1, "GET /other.xml HTTP/1.1\r\n\r\n"));
            }
        }

        [Fact]
        public void SetBinaryState_SendsActions_GetBinaryStateAnswers()
        {
            // The third argument fixes the answer PowerHome's side gives to formulas. Here it is
            // "1", which the status checks at the end depend on.
            using (PowerHomeRun ph = new PowerHomeRun("PHAlexaWemo.Example.exe", Ini(0), "1"))
            {
                // Even a SetBinaryState is answered with a GetBinaryStateResponse carrying the
                // state just set.
                Assert.Contains("<BinaryState>1</BinaryState></u:GetBinaryStateResponse>", Soap(Port1, "SetBinaryState", 1));
                ph.WaitFor("PowerHome 1001: ph_devicecontrol('X10+A1+ON')\n");
                Assert.Contains("<BinaryState>0</BinaryState>", Soap(Port1, "SetBinaryState", 0));
                // Off action type 3 sends the same device control as type 2, followed by a
                // pitrigger. The trigger carries the device name and the raw request text.
                ph.WaitFor("PowerHome 1001: ph_devicecontrol('X10+A1+OFF') + ph_pitrigger('ALEXAWEMO',1,2,1,2,0,'Kitchen Light','POST /upnp/control/basicevent1");
                Assert.Contains("<BinaryState>1</BinaryState><brightness>", Soap(Port2, "SetBinaryState", 1));
                // Action type 4 runs the action as a macro.
                ph.WaitFor("PowerHome 1001: ph_macro('LIVING ON')\n");
                Soap(Port2, "SetBinaryState", 0);
                // Action type 8 wraps the action in ph_zero(ph_formula(...)), escaping each single
                // quote as ~h7E~h27.
                ph.WaitFor("PowerHome 1001: ph_zero(ph_formula('ph_setglobal_s(~h7E~h27L~h7E~h27,~h7E~h27OFF~h7E~h27)'))\n");
                // Device 3's on action type 7 gives ph_formulabtn followed by a pitrigger.
                Soap(Port3, "SetBinaryState", 1);
                // A quote in the device name is escaped in the formula.
                ph.WaitFor("PowerHome 1001: ph_formulabtn('FAN') + ph_pitrigger('ALEXAWEMO',3,1,3,1,1,'Bob~h7E~h27s Fan',");

                // The state just set is answered as it is; after 3 s PowerHome is asked.
                Assert.Contains("<BinaryState>0</BinaryState>", Soap(Port1, "GetBinaryState", 1));
                Assert.Contains("<BinaryState>1</BinaryState>", Soap(Port3, "GetBinaryState", 1));
                // 3.2 s exceeds the 3 s during which the last set state is answered as is.
                Thread.Sleep(3200);
                // Once that window has passed, device 1 evaluates its status action through
                // PowerHome, shown in the next line's formula. The formula answer "1" is returned,
                // although the device was last set to 0.
                Assert.Contains("<BinaryState>1</BinaryState>", Soap(Port1, "GetBinaryState", 1));
                ph.WaitFor("PowerHome 1001: integer(ph_getdevicestat(0,'A1',1,0))\n");
                // Device 3 has no status action, so it still answers 1, its last set state.
                Assert.Contains("<BinaryState>1</BinaryState>", Soap(Port3, "GetBinaryState", 1));
            }
        }
    }
}
