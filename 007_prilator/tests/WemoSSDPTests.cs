/*
 * Exercises WemoSSDP in three ways: a search against a WemoSwitch created with port 49153, the
 * example program run in an empty network namespace, and raw replies fed straight to
 * ProcessSSDPdata. The first test checks what each lookup returns for a known and an unknown
 * address. It polls, because answers arrive while the search runs on its own thread.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace prilator.Tests
{
    // Runs inside stubs/netns.sh: multicast stays on loopback.
    public class WemoSSDPTests
    {
        [Fact]
        public void StartSSDP_FindsAnsweringSwitch_AndStopEndsTheSearch()
        {
            WemoSwitch.WemoSwitch wemo = new WemoSwitch.WemoSwitch(49153);
            WemoSSDP ssdp = new WemoSSDP();
            try
            {
                Assert.Equal(0, ssdp.StartSSDP());
                // A second start while the search still runs is expected to give 1 instead of 0.
                Assert.Equal(1, ssdp.StartSSDP());
                // Polls up to 100 times, 100 ms apart, which is about 10 s, for the switch's
                // answer.
                for (int i = 0; i < 100 && ssdp.GetWemoPort("127.0.0.1") == 0; i++) Thread.Sleep(100);

                Assert.Equal(49153, ssdp.GetWemoPort("127.0.0.1"));
                string ret = ssdp.GetWemoSSDPret("127.0.0.1");
                Assert.StartsWith("HTTP/1.1 200 OK\r\n", ret);
                Assert.Contains("LOCATION: http://127.0.0.1:49153/setup.xml", ret);
                // GetWemoSSDPall is expected to hold the single reply followed by a blank line.
                Assert.Equal(ret + "\r\n\r\n", ssdp.GetWemoSSDPall());
                Assert.Equal(0, ssdp.GetWemoPort("127.0.0.2"));
                Assert.Equal("", ssdp.GetWemoSSDPret("127.0.0.2"));

                Assert.Equal(0, ssdp.StopSSDP());
                // The thread ends after its listening window; then a start begins a new search.
                short again = 1;
                for (int i = 0; i < 50 && again == 1; i++) { Thread.Sleep(100); again = ssdp.StartSSDP(); }
                Assert.Equal(0, again);
            }
            finally
            {
                ssdp.StopSSDP();
                wemo.Stop();
            }
        }

        [Fact]
        public void NoNetwork_TheSearchFailsWithoutEndingTheProgram()
        {
            // The example in a network namespace of its own, where not even loopback is up.
            ProcessStartInfo psi = new ProcessStartInfo("unshare", "-n mono " + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "prilator.Example.exe"))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            };
            using (Process example = Process.Start(psi))
            {
                // The output is read to its end before WaitForExit, so a full pipe cannot block
                // the child.
                string output = example.StandardOutput.ReadToEnd();
                example.WaitForExit();
                // Exit code 0 from the void Main means no exception escaped, and the lookup
                // printed 0 because nothing was found.
                Assert.Equal(0, example.ExitCode);
                Assert.Contains("GetWemoPort(127.0.0.1): 0", output);
            }
        }

        [Fact]
        public void RepliesWithoutLocationAreSkipped()
        {
            WemoSSDP ssdp = new WemoSSDP();
            // The first reply has no LOCATION line and is expected to be dropped. The second gives
            // port 49154 and is stored exactly as received, blank line included.
            ssdp.ProcessSSDPdata(
                "HTTP/1.1 200 OK\r\nST: urn:Belkin:service:basicevent:1\r\nUSN: uuid:Socket-1_0-1::x\r\n\r\n" +
                "HTTP/1.1 200 OK\r\nLOCATION: http://127.0.0.3:49154/setup.xml\r\n01-NLS: abc \r\nUSN: uuid:Socket-1_0-2::urn\r\n\r\n");
            Assert.Equal(49154, ssdp.GetWemoPort("127.0.0.3"));
            Assert.Equal("HTTP/1.1 200 OK\r\nLOCATION: http://127.0.0.3:49154/setup.xml\r\n01-NLS: abc \r\nUSN: uuid:Socket-1_0-2::urn\r\n\r\n",
                ssdp.GetWemoSSDPall());
        }
    }
}
