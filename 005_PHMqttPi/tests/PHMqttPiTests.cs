/*
 * Checks the MQTT plug-in end to end against a real mosquitto broker that requires a user name and
 * password. Each test builds a Broker and a host process on it. The Broker's own client stands in
 * for the other devices: it publishes to topics under home/ and collects everything the plug-in
 * publishes under ph/. The tests follow incoming messages into the formulas PowerHome receives,
 * and commands into answers and broker-side effects such as message ids, retain flags and the
 * will. They also cover what happens on refused credentials, on an empty subscription list and on
 * a malformed topic filter.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using PowerHome.Tests;
using uPLibrary.Networking.M2Mqtt;
using uPLibrary.Networking.M2Mqtt.Messages;
using Xunit;

namespace PH_MqttPi.Tests
{
    /// <summary>
    /// A mosquitto broker of the test's own on a free loopback port that wants user/secret, and a
    /// client on it (subscribed to ph/#) that plays the other MQTT devices.
    /// </summary>
    class Broker : IDisposable
    {
        /// <summary>
        /// A fresh GUID-named directory per broker keeps parallel brokers' password and config
        /// files apart; Dispose deletes it recursively.
        /// </summary>
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "phmqttpi-" + Guid.NewGuid().ToString("N"));
        public readonly int Port;
        public readonly MqttClient Device;
        public readonly BlockingCollection<MqttMsgPublishEventArgs> Received = new BlockingCollection<MqttMsgPublishEventArgs>();
        readonly Process process;
        readonly StringBuilder log = new StringBuilder();

        public Broker()
        {
            Directory.CreateDirectory(Dir);
            Port = PowerHomeRun.FreePort();
            // Creates the password file with the single account user/secret, and waits for it
            // before the config that points at it is written.
            Process.Start("mosquitto_passwd", "-b -c " + Dir + "/passwd user secret").WaitForExit();
            // The broker listens only on loopback at the chosen port and refuses anonymous
            // clients. This is what makes the wrong-password test fail.
            File.WriteAllText(Dir + "/m.conf", "listener " + Port + " 127.0.0.1\nallow_anonymous false\npassword_file " + Dir + "/passwd\n");
            // Verbose mode logs each connect to stderr. Log collects it, so tests can check the
            // connect parameters.
            process = Process.Start(new ProcessStartInfo("mosquitto", "-v -c " + Dir + "/m.conf") { UseShellExecute = false, RedirectStandardError = true });
            process.ErrorDataReceived += (s, e) => { lock (log) log.AppendLine(e.Data); };
            process.BeginErrorReadLine();
            Device = new MqttClient("127.0.0.1", Port, false, null, null, MqttSslProtocols.None);
            // Every message delivered to the device client is queued here, and the tests take from
            // the queue with timeouts.
            Device.MqttMsgPublishReceived += (s, e) => Received.Add(e);
            // Retries roughly every 100 ms, up to 50 times, while the broker is still starting. A
            // refused connection throws SocketException, and a return of 0 means the connection
            // was accepted.
            for (int i = 0; i < 50; i++, Thread.Sleep(100))
            {
                try { Assert.Equal(0, Device.Connect("device", "user", "secret")); break; }
                catch (SocketException) { }
            }
            // Subscribing to ph/# at QoS 2 lets the device client see every plug-in publish at the
            // QoS it was sent with.
            Device.Subscribe(new[] { "ph/#" }, new byte[] { 2 });
        }

        public string Log { get { lock (log) return log.ToString(); } }

        public void Dispose()
        {
            // Disconnecting before killing the broker keeps the client's own close orderly.
            Device.Disconnect();
            process.Kill();
            process.WaitForExit();
            Directory.Delete(Dir, true);
        }
    }

    public class PHMqttPiTests
    {
        /// <summary>
        /// The password and the first topic filter are parameters so tests can provoke refused
        /// credentials and bad filters. The subscribe prefix home/ is put before every filter
        /// except one starting with $, and the publish prefix ph/ also applies to the will topic.
        /// Filters 2 and 5 set no QOS and read back as 0; filter 1 sets no action.
        /// </summary>
        static string Ini(int port, int options, string password = "secret", string firstFilter = "+/temperature")
        {
            return "[setup]\nhost=127.0.0.1\nport=" + port + "\nuserid=user\npassword=" + password +
                "\nclientid=powerhome-test\nwillflag=1\nwilltopic=status\nwillqos=1\nwillretain=1\nwillmessage=offline" +
                "\ncleansession=1\nkeepaliveperiod=30\npublishprefix=ph/\nsubscribeprefix=home/\nsubscribecount=5\noptions=" + options +
                "\n[subscribe_1]\ntopicfilter=" + firstFilter + "\nQOS=1\nactiontype=1" +
                "\n[subscribe_2]\ntopicfilter=kitchen/#\nactiontype=4\naction=KITCHEN" +
                "\n[subscribe_3]\ntopicfilter=hall/light\nQOS=2\nactiontype=2\naction=X10+B2+ON" +
                "\n[subscribe_4]\ntopicfilter=$alarm/siren\nQOS=1\nactiontype=9\naction=ph_setglobal_s('SIREN','ON')" +
                "\n[subscribe_5]\ntopicfilter=garage/+\nactiontype=6\naction=GARAGE\n";
        }

        static PowerHomeRun Run(string ini)
        {
            return new PowerHomeRun("PHMqttPi.Example.exe", ini);
        }

        [Fact]
        public void Enable_MessagesBecomeActions_StatusTriggers_Disable()
        {
            using (Broker broker = new Broker())
            {
                PowerHomeRun ph = Run(Ini(broker.Port, 1));
                using (ph)
                {
                    // Triggers come from the client's thread and may fall between the host's lines.
                    ph.WaitFor("PHPI_InitData: 0\n");
                    ph.WaitFor("PHPI_Enable: 0\n");
                    ph.WaitFor("PHPI_Status: 1\n");
                    Assert.Contains("as powerhome-test (p2, c1, k30, u'user')", broker.Log);
                    // After subscribing, the 255 trigger lists the QoS of each filter in order.
                    // Filters 1 to 5 give 1, 0, 2, 1, 0.
                    ph.WaitFor("PowerHome 1003: ph_pitrigger('MQTTPI',255,3,0,1,0,'MQTT topic(s) subscribed','1,0,2,1,0')\n");

                    // This topic matches both home/+/temperature and home/kitchen/#, so both
                    // filters act on the single delivery.
                    broker.Device.Publish("home/kitchen/temperature", Encoding.UTF8.GetBytes("21.5"), 1, false);
                    // Two filters match; mosquitto sends the message once, at the QoS it chooses.
                    ph.WaitFor("PowerHome 1003: ph_pitrigger('MQTTPI',1,1,");
                    ph.WaitFor(",0,0,'home/kitchen/temperature','21.5')\n");
                    ph.WaitFor("PowerHome 1003: ph_setvar_s(2,1,'home/kitchen/temperature') + ph_setvar_s(2,2,'21.5') + ph_setvar_s(2,3,'");
                    // Values 6 and 7 are the matching filter's number and its full, prefixed
                    // filter; the formula then ends with the filter's action.
                    ph.WaitFor("ph_setvar_s(2,6,'2') + ph_setvar_s(2,7,'home/kitchen/#') + ph_macro('KITCHEN')\n");
                    broker.Device.Publish("home/hall/light", Encoding.UTF8.GetBytes("on"), 2, false);
                    ph.WaitFor("PowerHome 1003: ph_devicecontrol('X10+B2+ON')\n");
                    // Matches $alarm/siren, which was subscribed without the home/ prefix.
                    broker.Device.Publish("alarm/siren", Encoding.UTF8.GetBytes("it's on"), 1, false);
                    // Action type 9 adds setvars 1 to 7, ph_zero(ph_formula(...)) and a pitrigger,
                    // all in one formula. Single quotes in both the payload and the action are
                    // escaped as ~h7E~h27.
                    ph.WaitFor("PowerHome 1003: ph_setvar_s(2,1,'alarm/siren') + ph_setvar_s(2,2,'it~h7E~h27s on') + ph_setvar_s(2,3,'1') + ph_setvar_s(2,4,'0') + ph_setvar_s(2,5,'0') + " +
                        "ph_setvar_s(2,6,'4') + ph_setvar_s(2,7,'alarm/siren') + ph_zero(ph_formula('ph_setglobal_s(~h7E~h27SIREN~h7E~h27,~h7E~h27ON~h7E~h27)')) + " +
                        "ph_pitrigger('MQTTPI',4,1,1,0,0,'alarm/siren','it~h7E~h27s on')\n");
                    broker.Device.Publish("home/garage/door", Encoding.UTF8.GetBytes("open"), 0, false);
                    ph.WaitFor("ph_setvar_s(2,6,'5') + ph_setvar_s(2,7,'home/garage/+') + ph_formulabtn('GARAGE')\n");
                    // Neither topic matches any filter: home/other has no filter, and + in
                    // home/garage/+ spans a single level, not garage/door/lock.
                    broker.Device.Publish("home/other", Encoding.UTF8.GetBytes("x"), 0, false);
                    broker.Device.Publish("home/garage/door/lock", Encoding.UTF8.GetBytes("x"), 0, false);

                    // PUB: the publish prefix, or none after $; the message id comes back.
                    string id = ph.Ask("100,1,0,hello,world");
                    Assert.True(int.Parse(id) > 0);
                    ph.WaitFor("PowerHome 1003: ph_pitrigger('MQTTPI',255,2,0," + id + ",1,'MQTT message published','')\n");
                    MqttMsgPublishEventArgs got;
                    Assert.True(broker.Received.TryTake(out got, 5000));
                    Assert.Equal("ph/hello", got.Topic);
                    Assert.Equal("world", Encoding.UTF8.GetString(got.Message));
                    Assert.Equal(1, got.QosLevel);
                    // The $ keeps the topic unprefixed, and lData2 1 makes the message retained.
                    ph.Ask("100,0,1,$ph/raw,value");
                    Assert.True(broker.Received.TryTake(out got, 5000));
                    Assert.Equal("ph/raw", got.Topic);
                    // Retained: a new subscription gets it again, marked as such.
                    broker.Device.Subscribe(new[] { "ph/raw" }, new byte[] { 0 });
                    Assert.True(broker.Received.TryTake(out got, 5000));
                    Assert.True(got.Retain);
                    // A wildcard is not allowed in a publish topic.
                    Assert.Equal("*ERROR - Invalid Topic", ph.Ask("100,0,0,a/#,x"));
                    // A payload of a single space counts as empty.
                    Assert.Equal("*ERROR - Message cannot be empty", ph.Ask("100,0,0,a, "));

                    // Command 3 with lData1 1 unsubscribes the filters and reports it in a
                    // trigger.
                    Assert.Equal("0", ph.Ask("3,1,0,,"));
                    ph.WaitFor("'MQTT topic(s) unsubscribed'");
                    Assert.Equal("0", ph.Ask("3,0,0,,"));
                }
                ph.WaitFor("'MQTT Client connection closed'");
                Assert.Contains("PHPI_Disable: 0\n", ph.Output);
                Assert.Contains("PHPI_Status: 0\n", ph.Output);
                Assert.Contains("PHPI_Close: 0\n", ph.Output);
                Assert.DoesNotContain("home/other", ph.Output);
                Assert.DoesNotContain("lock", ph.Output);
                // No 256 error trigger appeared during the whole run.
                Assert.DoesNotContain(",256,", ph.Output);
                // A clean disconnect sends no will.
                MqttMsgPublishEventArgs will;
                // Within 500 ms nothing more arrives, so no will was published.
                Assert.False(broker.Received.TryTake(out will, 500));
            }
        }

        [Fact]
        public void Commands()
        {
            using (Broker broker = new Broker())
            using (PowerHomeRun ph = Run(Ini(broker.Port, 0)))
            {
                ph.WaitFor("PHPI_Status: 1\n");
                // Command 0,0 lists every filter. The list ends after filter 5 with blank lines,
                // so waiting for that block means the whole listing has arrived.
                string all = ph.WaitFor("*Subscribe Topic Filter 5*\nTopic Filter : home/garage/+\nQOS: 0\nAction Type : 6\nAction: GARAGE\n\n\n", ph.Command("0,0,0,,"));
                Assert.Contains("*Subscribe Topic Filter 4*\nTopic Filter : alarm/siren\nQOS: 1\nAction Type : 9\nAction: ph_setglobal_s('SIREN','ON')", all);
                Assert.Equal("*Subscribe Topic Filter 1*\nTopic Filter : home/+/temperature\nQOS: 1\nAction Type : 1\nAction: \n\n\n",
                    ph.WaitFor("Action: \n\n\n", ph.Command("0,1,0,,")));
                // Filters are numbered 1 to subscribecount, so 6 is out of range here.
                Assert.StartsWith("*ERROR - Invalid subscribe number", ph.Ask("0,6,0,,"));

                // Command 1 with lData1 from 1 to 19 returns one connection setting each, in this
                // order. Settings 10 and 16 show the publish prefix ph/, and the will topic
                // includes it.
                string[] info = { "127.0.0.1", broker.Port.ToString(), "0", "", "", "0", "powerhome-test", "user", "1", "ph/status",
                    "1", "1", "offline", "1", "30", "ph/", "home/", "5", "0" };
                for (int i = 0; i < info.Length; i++) Assert.Equal(info[i], ph.Ask("1," + (i + 1) + ",0,,"));
                // lData1 0 returns a labeled "Host: ..." line instead of a bare value.
                Assert.Equal("Host: 127.0.0.1", ph.Ask("1,0,0,,"));
                Assert.Equal("*ERROR - Invalid option", ph.Ask("1,20,0,,"));

                // Command 2 reads one field of a filter, chosen by lData2: 0 the prefixed filter,
                // 1 QoS, 2 action type, 3 action. Any other field is rejected.
                Assert.Equal("home/garage/+", ph.Ask("2,5,0,,"));
                Assert.Equal("0", ph.Ask("2,5,1,,"));
                Assert.Equal("6", ph.Ask("2,5,2,,"));
                Assert.Equal("GARAGE", ph.Ask("2,5,3,,"));
                Assert.Equal("*ERROR - Invalid option", ph.Ask("2,5,4,,"));
                // Filter number 0 is rejected, since numbering starts at 1.
                Assert.Equal("*ERROR - Invalid subscribe number", ph.Ask("2,0,0,,"));

                for (int i = 0; i <= 2; i++) Assert.Equal("0", ph.Ask("3," + i + ",0,,"));
                Assert.Equal("0", ph.Ask("3,3,2,,"));
                Assert.Equal("0", ph.Ask("3,4,2,,"));
                // With lData2 9 the command is rejected as out of range, while 2 is accepted.
                Assert.Equal("*ERROR - topic number out of range", ph.Ask("3,4,9,,"));
                Assert.Equal("*ERROR - Invalid option", ph.Ask("3,5,0,,"));

                // Command 4 appends a filter with lData1 as QoS, lData2 as action type, sData1 as
                // filter and sData2 as action. The answer 6 is the new filter's number, and the
                // filter gets the home/ prefix.
                Assert.Equal("6", ph.Ask("4,2,8,new/+,PROGRAM"));
                Assert.Equal("home/new/+ 2 8 PROGRAM", ph.Ask("2,6,0,,") + " " + ph.Ask("2,6,1,,") + " " + ph.Ask("2,6,2,,") + " " + ph.Ask("2,6,3,,"));
                // # must be the last level, so a/#/b is rejected.
                Assert.Equal("*ERROR - Bad Topic Filter", ph.Ask("4,0,0,a/#/b,x"));
                // Commands 5, 6 and 7 replace filter 6's filter, action type and action, with QoS
                // 0, 1 and 2 respectively. Because of the $, top/q is stored without the prefix.
                for (int q = 0; q <= 2; q++)
                {
                    Assert.Equal("0", ph.Ask((5 + q) + ",6,4,$top/" + q + ",MACRO"));
                    Assert.Equal("top/" + q + " " + q + " 4 MACRO", ph.Ask("2,6,0,,") + " " + ph.Ask("2,6,1,,") + " " + ph.Ask("2,6,2,,") + " " + ph.Ask("2,6,3,,"));
                }
                // Only 6 filters exist at this point, so number 7 cannot be changed.
                Assert.Equal("*ERROR - Topic number to change is out of range", ph.Ask("5,7,0,x,x"));
                // A + must fill a whole level, so +x is rejected.
                Assert.Equal("*ERROR - Bad Topic Filter", ph.Ask("6,6,0,+x,x"));
                // Command 8 returns the number of the filter equal to sData1, or 0 when no filter
                // matches.
                Assert.Equal("6", ph.Ask("8,0,0,top/2,"));
                Assert.Equal("0", ph.Ask("8,0,0,top/9,"));

                // Command 10 reads client properties 0 to 14. Property 3 is skipped here and
                // exercised with get and set below.
                string[] props = { "1", "1", "powerhome-test", null, "3", "10000", "100", "1883", "8883", "30000", "30000", "True", "ph/status", "1", "offline" };
                for (int i = 0; i < props.Length; i++) if (props[i] != null) Assert.Equal(props[i], ph.Ask("10," + i + ",0,,"));
                // Setting property 3 to 3 reads back 3; setting it to 7 reads back 4.
                Assert.Equal("4", ph.Ask("10,3,0,get,"));
                Assert.Equal("0", ph.Ask("10,3,3,set,"));
                Assert.Equal("3", ph.Ask("10,3,0,get,"));
                Assert.Equal("0", ph.Ask("10,3,7,set,"));
                Assert.Equal("4", ph.Ask("10,3,0,get,"));
                Assert.StartsWith("*ERROR - sdata1 must have", ph.Ask("10,3,0,other,"));
                Assert.Equal("*ERROR - Invalid option", ph.Ask("10,15,0,,"));
                Assert.Equal("*ERROR - Invalid command", ph.Ask("9,0,0,,"));
            }
        }

        [Fact]
        public void WillOnCrash_RefusedCredentials_AndBadFilter()
        {
            using (Broker broker = new Broker())
            {
                using (PowerHomeRun ph = Run(Ini(broker.Port, 0)))
                {
                    ph.WaitFor("PHPI_Status: 1\n");
                    // Killing the host skips Disable and its clean disconnect, so the broker
                    // publishes the will. Dispose then finds the process already exited.
                    ph.Kill();
                }
                // The will: the publish prefix, QoS 1, retained.
                MqttMsgPublishEventArgs will;
                Assert.True(broker.Received.TryTake(out will, 5000));
                Assert.Equal("ph/status", will.Topic);
                Assert.Equal("offline", Encoding.UTF8.GetString(will.Message));
                Assert.Equal(1, will.QosLevel);
                broker.Device.Subscribe(new[] { "ph/status" }, new byte[] { 1 });
                Assert.True(broker.Received.TryTake(out will, 5000));
                Assert.True(will.Retain);

                using (PowerHomeRun ph = Run(Ini(broker.Port, 2, "wrong")))
                {
                    // Wrong credentials make Enable return 5, and the plug-in stays disabled.
                    ph.WaitFor("PHPI_Enable: 5\nPHPI_Status: 0\n");
                }
                // Nothing to subscribe: Enable fails and does not stay connected.
                using (PowerHomeRun ph = Run(Ini(broker.Port, 0).Replace("subscribecount=5", "subscribecount=0")))
                {
                    ph.WaitFor("PHPI_Enable: 1001\nPHPI_Status: 0\n");
                    // Property 0, which answered 1 while connected, answers 0 here.
                    Assert.Equal("0", ph.Ask("10,0,0,,"));
                }
                using (PowerHomeRun ph = Run(Ini(broker.Port, 2, "secret", "a/#/b")))
                {
                    // A filter with # before its last level makes InitData return 2. With debug 2
                    // it is reported as a 256 trigger naming the section and the prefixed filter.
                    ph.WaitFor("PHPI_InitData: 2\n");
                    ph.WaitFor("PowerHome 1003: ph_pitrigger('MQTTPI',256,2,1,0,0,'Bad Topic Filter for SUBSCRIBE_1','home/a/#/b')\n");
                }
            }
        }
    }
}
