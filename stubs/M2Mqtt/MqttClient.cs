// Replaces the M2Mqtt library (no registry here serves it): an MQTT 3.1 / 3.1.1 client over TCP,
// over TLS (SslStream) when secure, with only the members that 001_PHMqtt and 005_PHMqttPi call.
// Events are raised in order on one dispatcher thread per connection.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using uPLibrary.Networking.M2Mqtt.Messages;

namespace uPLibrary.Networking.M2Mqtt
{
    public enum MqttProtocolVersion
    {
        Version_3_1 = 3,
        Version_3_1_1 = 4
    }

    public enum MqttSslProtocols
    {
        None,
        SSLv3,
        TLSv1_0,
        TLSv1_1,
        TLSv1_2
    }

    /// <summary>
    /// The values the client works with.
    /// </summary>
    public class MqttSettings
    {
        // Used when the client is given no port (0).
        public int Port { get { return 1883; } }
        public int SslPort { get { return 8883; } }

        // Milliseconds to wait for the broker's CONNACK.
        public int TimeoutOnConnection { get { return 30000; } }

        // Milliseconds allowed for the rest of a packet once its first byte has arrived.
        public int TimeoutOnReceiving { get { return 30000; } }

        // An unacknowledged QoS 1 or 2 message is sent again every DelayOnRetry milliseconds, at
        // most AttemptsOnRetry times; then it is given up (MqttMsgPublished with IsPublished false).
        public int AttemptsOnRetry { get { return 3; } }
        public int DelayOnRetry { get { return 10000; } }

        // Most QoS 1 and 2 messages waiting for the broker at once; Publish refuses more.
        public int InflightQueueSize { get { return 100; } }
    }

    public class MqttClient
    {
        public delegate void ConnectionClosedEventHandler(object sender, EventArgs e);
        public delegate void MqttMsgPublishedEventHandler(object sender, MqttMsgPublishedEventArgs e);
        public delegate void MqttMsgPublishEventHandler(object sender, MqttMsgPublishEventArgs e);
        public delegate void MqttMsgSubscribedEventHandler(object sender, MqttMsgSubscribedEventArgs e);
        public delegate void MqttMsgUnsubscribedEventHandler(object sender, MqttMsgUnsubscribedEventArgs e);

        public event ConnectionClosedEventHandler ConnectionClosed;
        public event MqttMsgPublishedEventHandler MqttMsgPublished;
        public event MqttMsgPublishEventHandler MqttMsgPublishReceived;
        public event MqttMsgSubscribedEventHandler MqttMsgSubscribed;
        public event MqttMsgUnsubscribedEventHandler MqttMsgUnsubscribed;

        // Fixed header: packet type in the high nibble.
        private const byte CONNECT = 0x10, CONNACK = 0x20, PUBLISH = 0x30, PUBACK = 0x40, PUBREC = 0x50,
            PUBREL = 0x62, PUBCOMP = 0x70, SUBSCRIBE = 0x82, SUBACK = 0x90, UNSUBSCRIBE = 0xA2,
            UNSUBACK = 0xB0, PINGREQ = 0xC0, DISCONNECT = 0xE0;

        private class Inflight
        {
            public byte Header;
            public byte[] Body;
            public bool Released;   // PUBREC came: PUBREL sent, PUBCOMP awaited
            public DateTime SentAt;
            public int Attempts;
        }

        private readonly string host;
        private readonly int port;
        private readonly bool secure;
        private readonly X509Certificate caCert;
        private readonly X509Certificate clientCert;
        private readonly MqttSslProtocols sslProtocol;

        private readonly object sendLock = new object();
        private readonly Dictionary<ushort, Inflight> inflight = new Dictionary<ushort, Inflight>();
        private readonly HashSet<ushort> receivedQos2 = new HashSet<ushort>();
        private readonly ManualResetEvent connack = new ManualResetEvent(false);
        private TcpClient tcp;
        private Stream stream;
        private BlockingCollection<Action> events;
        private Thread dispatcher;
        private ManualResetEvent closed;
        private byte connackCode;
        private ushort lastId;
        private ushort keepAlive;
        private DateTime lastSent;

        public MqttClient(string brokerHostName, int brokerPort, bool secure, X509Certificate caCert, X509Certificate clientCert, MqttSslProtocols sslProtocol)
        {
            Settings = new MqttSettings();
            host = brokerHostName;
            port = brokerPort > 0 ? brokerPort : (secure ? Settings.SslPort : Settings.Port);
            this.secure = secure;
            this.caCert = caCert;
            this.clientCert = clientCert;
            this.sslProtocol = sslProtocol;
            ProtocolVersion = MqttProtocolVersion.Version_3_1_1;
        }

        public bool IsConnected { get; private set; }
        public string ClientId { get; private set; }
        public bool CleanSession { get; private set; }
        public MqttProtocolVersion ProtocolVersion { get; set; }
        public MqttSettings Settings { get; private set; }
        public bool WillFlag { get; private set; }
        public string WillTopic { get; private set; }
        public string WillMessage { get; private set; }
        public byte WillQosLevel { get; private set; }

        public byte Connect(string clientId)
        {
            return Connect(clientId, null, null, false, 0, false, null, null, true, 60);
        }

        public byte Connect(string clientId, string username, string password)
        {
            return Connect(clientId, username, password, false, 0, false, null, null, true, 60);
        }

        /// <summary>
        /// Connects and returns the broker's CONNACK return code (0 accepted).
        /// </summary>
        public byte Connect(string clientId, string username, string password, bool willRetain, byte willQosLevel, bool willFlag, string willTopic, string willMessage, bool cleanSession, ushort keepAlivePeriod)
        {
            ClientId = clientId;
            CleanSession = cleanSession;
            WillFlag = willFlag;
            WillTopic = willTopic;
            WillMessage = willMessage;
            WillQosLevel = willQosLevel;
            keepAlive = keepAlivePeriod;

            MemoryStream body = new MemoryStream();
            WriteString(body, ProtocolVersion == MqttProtocolVersion.Version_3_1 ? "MQIsdp" : "MQTT");
            body.WriteByte((byte)ProtocolVersion);
            body.WriteByte((byte)((cleanSession ? 0x02 : 0) |
                (willFlag ? 0x04 | (willQosLevel << 3) | (willRetain ? 0x20 : 0) : 0) |
                (password != null ? 0x40 : 0) | (username != null ? 0x80 : 0)));
            body.WriteByte((byte)(keepAlivePeriod >> 8));
            body.WriteByte((byte)keepAlivePeriod);
            WriteString(body, clientId);
            if (willFlag)
            {
                WriteString(body, willTopic);
                WriteString(body, willMessage);
            }
            if (username != null) WriteString(body, username);
            if (password != null) WriteString(body, password);

            TcpClient newTcp = new TcpClient(host, port);
            Stream newStream = newTcp.GetStream();
            if (secure)
            {
                SslStream ssl = new SslStream(newStream, false, ValidateBroker);
                X509CertificateCollection certs = new X509CertificateCollection();
                if (clientCert != null) certs.Add(clientCert);
                ssl.AuthenticateAsClient(host, certs, Protocols(), false);
                newStream = ssl;
            }
            lock (sendLock)
            {
                tcp = newTcp;
                stream = newStream;
                events = new BlockingCollection<Action>();
                closed = new ManualResetEvent(false);
            }
            connack.Reset();
            dispatcher = new Thread(Dispatch) { IsBackground = true };
            dispatcher.Start(events);
            new Thread(Receive) { IsBackground = true }.Start(newStream);
            Send(CONNECT, body.ToArray());
            if (!connack.WaitOne(Settings.TimeoutOnConnection))
            {
                Close();
                throw new TimeoutException("The broker sent no CONNACK");
            }
            if (connackCode != 0)
            {
                Close();
                return connackCode;
            }
            IsConnected = true;
            new Thread(Keep) { IsBackground = true }.Start(closed);
            return 0;
        }

        // Does nothing when the client is not connected; else returns once the connection's
        // events, ConnectionClosed the last, have been raised.
        public void Disconnect()
        {
            if (!IsConnected) return;
            Thread raising = dispatcher;
            Send(DISCONNECT, new byte[0]);
            Close();
            if (Thread.CurrentThread != raising) raising.Join();
        }

        /// <summary>
        /// Sends the message and returns its message id; QoS 1 and 2 are acknowledged later
        /// through MqttMsgPublished.
        /// </summary>
        public ushort Publish(string topic, byte[] message, byte qosLevel, bool retain)
        {
            if (qosLevel > 2) throw new ArgumentOutOfRangeException("qosLevel");
            ushort id = NextId();
            MemoryStream body = new MemoryStream();
            WriteString(body, topic);
            if (qosLevel > 0) WriteId(body, id);
            body.Write(message, 0, message.Length);
            byte[] packetBody = body.ToArray();
            byte header = (byte)(PUBLISH | (qosLevel << 1) | (retain ? 1 : 0));
            if (qosLevel > 0)
            {
                lock (inflight)
                {
                    // This stub throws once 100 QoS 1 or 2 messages are waiting for the broker;
                    // M2Mqtt's default InflightQueueSize is int.MaxValue.
                    if (inflight.Count >= Settings.InflightQueueSize) throw new InvalidOperationException("Too many messages wait for the broker");
                    inflight[id] = new Inflight { Header = header, Body = packetBody, SentAt = DateTime.UtcNow };
                }
            }
            try
            {
                Send(header, packetBody);
            }
            catch (Exception)
            {
                lock (inflight) inflight.Remove(id);
                throw;
            }
            if (qosLevel == 0) Raise(() => MqttMsgPublished?.Invoke(this, new MqttMsgPublishedEventArgs(id, true)));
            return id;
        }

        public ushort Subscribe(string[] topics, byte[] qosLevels)
        {
            if (topics.Length == 0 || topics.Length != qosLevels.Length) throw new ArgumentException("One QoS level is needed for each topic");
            ushort id = NextId();
            MemoryStream body = new MemoryStream();
            WriteId(body, id);
            for (int i = 0; i < topics.Length; i++)
            {
                WriteString(body, topics[i]);
                body.WriteByte(qosLevels[i]);
            }
            Send(SUBSCRIBE, body.ToArray());
            return id;
        }

        public ushort Unsubscribe(string[] topics)
        {
            if (topics.Length == 0) throw new ArgumentException("No topic to unsubscribe");
            ushort id = NextId();
            MemoryStream body = new MemoryStream();
            WriteId(body, id);
            foreach (string topic in topics) WriteString(body, topic);
            Send(UNSUBSCRIBE, body.ToArray());
            return id;
        }

        private ushort NextId()
        {
            lock (sendLock)
            {
                lastId = (ushort)(lastId == ushort.MaxValue ? 1 : lastId + 1);
                return lastId;
            }
        }

        private SslProtocols Protocols()
        {
            switch (sslProtocol)
            {
                case MqttSslProtocols.SSLv3: return SslProtocols.Ssl3;
                case MqttSslProtocols.TLSv1_0: return SslProtocols.Tls;
                case MqttSslProtocols.TLSv1_1: return SslProtocols.Tls11;
                case MqttSslProtocols.TLSv1_2: return SslProtocols.Tls12;
                // For MqttSslProtocols.None this stub offers TLS 1.0 to 1.2, while M2Mqtt passes
                // SslProtocols.None and lets the system choose.
                default: return SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12;
            }
        }

        // The broker is trusted when the system trusts it, or when its chain ends at the CA
        // certificate given; its name must match either way.
        private bool ValidateBroker(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors errors)
        {
            if (errors == SslPolicyErrors.None) return true;
            if (caCert == null || errors != SslPolicyErrors.RemoteCertificateChainErrors) return false;
            X509Certificate2 ca = new X509Certificate2(caCert);
            X509Chain own = new X509Chain();
            own.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
            own.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority;
            own.ChainPolicy.ExtraStore.Add(ca);
            return own.Build(new X509Certificate2(certificate)) &&
                own.ChainElements[own.ChainElements.Count - 1].Certificate.Thumbprint == ca.Thumbprint;
        }

        private static void WriteString(Stream s, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            WriteId(s, (ushort)bytes.Length);
            s.Write(bytes, 0, bytes.Length);
        }

        private static void WriteId(Stream s, ushort value)
        {
            s.WriteByte((byte)(value >> 8));
            s.WriteByte((byte)value);
        }

        private static ushort ReadId(byte[] body, int pos)
        {
            return (ushort)((body[pos] << 8) | body[pos + 1]);
        }

        private void Send(byte header, byte[] body)
        {
            MemoryStream packet = new MemoryStream();
            packet.WriteByte(header);
            int length = body.Length;
            do
            {
                byte digit = (byte)(length % 128);
                length /= 128;
                packet.WriteByte((byte)(length > 0 ? digit | 0x80 : digit));
            } while (length > 0);
            packet.Write(body, 0, body.Length);
            lock (sendLock)
            {
                if (stream == null) throw new InvalidOperationException("The client is not connected");
                packet.WriteTo(stream);
                stream.Flush();
                lastSent = DateTime.UtcNow;
            }
        }

        private void SendId(byte header, ushort id)
        {
            MemoryStream body = new MemoryStream();
            WriteId(body, id);
            Send(header, body.ToArray());
        }

        private void Raise(Action action)
        {
            try { events.Add(action); }
            catch (InvalidOperationException) { }   // the connection's dispatcher has ended
        }

        private void Dispatch(object queue)
        {
            foreach (Action action in ((BlockingCollection<Action>)queue).GetConsumingEnumerable())
            {
                try { action(); }
                catch (Exception) { }
            }
        }

        private void Receive(object state)
        {
            Stream s = (Stream)state;
            try
            {
                while (true)
                {
                    s.ReadTimeout = Timeout.Infinite;
                    int header = s.ReadByte();
                    if (header < 0) break;
                    s.ReadTimeout = Settings.TimeoutOnReceiving;
                    int length = 0, shift = 0, digit;
                    do
                    {
                        digit = s.ReadByte();
                        if (digit < 0) throw new EndOfStreamException();
                        length |= (digit & 0x7F) << shift;
                        shift += 7;
                    } while ((digit & 0x80) != 0);
                    byte[] body = new byte[length];
                    for (int read = 0, n; read < length; read += n)
                    {
                        n = s.Read(body, read, length - read);
                        if (n <= 0) throw new EndOfStreamException();
                    }
                    Handle(header, body);
                }
            }
            catch (Exception) { }
            Close(s);
        }

        private void Handle(int header, byte[] body)
        {
            // Acknowledgements start with the packet id they answer.
            ushort packetId = body.Length >= 2 ? ReadId(body, 0) : (ushort)0;
            switch (header & 0xF0)
            {
                case CONNACK:
                    connackCode = body[1];
                    connack.Set();
                    break;
                case PUBLISH:
                    int qos = (header >> 1) & 3;
                    int pos = 2 + ReadId(body, 0);
                    string topic = Encoding.UTF8.GetString(body, 2, pos - 2);
                    ushort id = 0;
                    if (qos > 0)
                    {
                        id = ReadId(body, pos);
                        pos += 2;
                    }
                    byte[] message = new byte[body.Length - pos];
                    Array.Copy(body, pos, message, 0, message.Length);
                    MqttMsgPublishEventArgs args = new MqttMsgPublishEventArgs(topic, message, (header & 0x08) != 0, (byte)qos, (header & 0x01) != 0);
                    bool first = true;
                    if (qos == 2)
                    {
                        // Delivered once: a repeated id before its PUBREL is a resend.
                        lock (receivedQos2) first = receivedQos2.Add(id);
                        SendId(PUBREC, id);
                    }
                    else if (qos == 1) SendId(PUBACK, id);
                    if (first) Raise(() => MqttMsgPublishReceived?.Invoke(this, args));
                    break;
                case PUBACK:
                case PUBCOMP:
                    Acknowledged(packetId);
                    break;
                case PUBREC:
                    lock (inflight)
                    {
                        Inflight m;
                        if (inflight.TryGetValue(packetId, out m))
                        {
                            m.Released = true;
                            m.SentAt = DateTime.UtcNow;
                        }
                    }
                    SendId(PUBREL, packetId);
                    break;
                case PUBREL & 0xF0:
                    lock (receivedQos2) receivedQos2.Remove(packetId);
                    SendId(PUBCOMP, packetId);
                    break;
                case SUBACK:
                    byte[] granted = new byte[body.Length - 2];
                    Array.Copy(body, 2, granted, 0, granted.Length);
                    Raise(() => MqttMsgSubscribed?.Invoke(this, new MqttMsgSubscribedEventArgs(packetId, granted)));
                    break;
                case UNSUBACK:
                    Raise(() => MqttMsgUnsubscribed?.Invoke(this, new MqttMsgUnsubscribedEventArgs(packetId)));
                    break;
            }
        }

        private void Acknowledged(ushort id)
        {
            lock (inflight)
            {
                if (!inflight.Remove(id)) return;
            }
            Raise(() => MqttMsgPublished?.Invoke(this, new MqttMsgPublishedEventArgs(id, true)));
        }

        // Pings the broker when nothing was sent for the keep-alive period, and sends
        // unacknowledged messages again, until the connection closes.
        private void Keep(object state)
        {
            ManualResetEvent stop = (ManualResetEvent)state;
            while (!stop.WaitOne(500))
            {
                try
                {
                    // This stub sends PINGREQ without waiting for a PINGRESP, which Handle
                    // ignores, so the ping does not detect a broker that stops answering; M2Mqtt
                    // closes the connection when no PINGRESP comes in time.
                    if (keepAlive > 0 && (DateTime.UtcNow - lastSent).TotalSeconds >= keepAlive) Send(PINGREQ, new byte[0]);
                    List<KeyValuePair<ushort, Inflight>> due = new List<KeyValuePair<ushort, Inflight>>();
                    lock (inflight)
                    {
                        foreach (KeyValuePair<ushort, Inflight> pair in inflight)
                        {
                            if ((DateTime.UtcNow - pair.Value.SentAt).TotalMilliseconds >= Settings.DelayOnRetry) due.Add(pair);
                        }
                        foreach (KeyValuePair<ushort, Inflight> pair in due)
                        {
                            pair.Value.SentAt = DateTime.UtcNow;
                            if (++pair.Value.Attempts > Settings.AttemptsOnRetry) inflight.Remove(pair.Key);
                        }
                    }
                    foreach (KeyValuePair<ushort, Inflight> pair in due)
                    {
                        ushort id = pair.Key;
                        if (pair.Value.Attempts > Settings.AttemptsOnRetry) Raise(() => MqttMsgPublished?.Invoke(this, new MqttMsgPublishedEventArgs(id, false)));
                        else if (pair.Value.Released) SendId(PUBREL, id);
                        else Send((byte)(pair.Value.Header | 0x08), pair.Value.Body);
                    }
                }
                catch (Exception) { }
            }
        }

        private void Close()
        {
            Close(null);
        }

        // Closes the connection; given a stream, only while that stream is still the current one.
        private void Close(Stream current)
        {
            bool wasConnected;
            BlockingCollection<Action> queue;
            lock (sendLock)
            {
                if (tcp == null || (current != null && current != stream)) return;
                tcp.Close();
                tcp = null;
                stream = null;
                wasConnected = IsConnected;
                IsConnected = false;
                closed.Set();
                queue = events;
            }
            if (wasConnected) Raise(() => ConnectionClosed?.Invoke(this, EventArgs.Empty));
            queue.CompleteAdding();
        }
    }
}
