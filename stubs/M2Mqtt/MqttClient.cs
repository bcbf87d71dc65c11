// Stands in for uPLibrary.Networking.M2Mqtt.MqttClient of the M2Mqtt library (not served):
// an MQTT 3.1.1 client over plain TCP. Connect sends client id, user name and password and waits
// for CONNACK; Subscribe waits for SUBACK; Publish sends QoS 0 at once and waits for the broker's
// acknowledgement for QoS 1 (PUBACK) and 2 (PUBREC/PUBREL/PUBCOMP). A reader thread answers the
// broker and a dispatcher thread raises the events, so handlers may publish or subscribe.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using uPLibrary.Networking.M2Mqtt.Messages;

namespace uPLibrary.Networking.M2Mqtt
{
    /// <summary>
    /// Only None exists in this stub, while M2Mqtt's enumeration also names SSL and TLS versions.
    /// </summary>
    public enum MqttSslProtocols
    {
        None
    }

    public class MqttClient
    {
        public const int MQTT_BROKER_DEFAULT_PORT = 1883;
        private const int Timeout = 30000;

        private const byte CONNECT = 1, CONNACK = 2, PUBLISH = 3, PUBACK = 4, PUBREC = 5, PUBREL = 6,
            PUBCOMP = 7, SUBSCRIBE = 8, SUBACK = 9, PINGREQ = 12, PINGRESP = 13, DISCONNECT = 14;

        public delegate void MqttMsgPublishEventHandler(object sender, MqttMsgPublishEventArgs e);
        public delegate void MqttMsgPublishedEventHandler(object sender, MqttMsgPublishedEventArgs e);
        public delegate void ConnectionClosedEventHandler(object sender, EventArgs e);

        public event MqttMsgPublishEventHandler MqttMsgPublishReceived;
        public event MqttMsgPublishedEventHandler MqttMsgPublished;
        public event ConnectionClosedEventHandler ConnectionClosed;

        private readonly string brokerHostName;
        private readonly int brokerPort;
        private TcpClient tcp;
        private Stream stream;
        private readonly object writeLock = new object();
        private readonly object stateLock = new object();
        private int nextMessageId;
        // Packet id -> (wait handle, reply packet type and payload), for acknowledgements awaited.
        private readonly Dictionary<int, Waiter> waiters = new Dictionary<int, Waiter>();
        private readonly HashSet<ushort> receivedExactlyOnce = new HashSet<ushort>();
        private BlockingCollection<Action> events;
        private Timer keepAliveTimer;
        private DateTime lastSent;
        private int closed;

        public MqttClient(string brokerHostName)
            : this(brokerHostName, MQTT_BROKER_DEFAULT_PORT, false, null, null, MqttSslProtocols.None)
        {
        }

        public MqttClient(string brokerHostName, int brokerPort, bool secure, X509Certificate caCert, X509Certificate clientCert, MqttSslProtocols sslProtocol)
        {
            // A secure connection throws NotSupportedException in this stub, whereas M2Mqtt opens
            // it over SSL/TLS with the given certificates.
            if (secure)
            {
                throw new NotSupportedException("This MQTT client speaks plain TCP only.");
            }
            this.brokerHostName = brokerHostName;
            this.brokerPort = brokerPort;
        }

        public bool IsConnected { get; private set; }

        public string ClientId { get; private set; }

        public byte Connect(string clientId)
        {
            return Connect(clientId, null, null, true, 60);
        }

        public byte Connect(string clientId, string username, string password, bool cleanSession, ushort keepAlivePeriod)
        {
            var body = new MemoryStream();
            WriteString(body, "MQTT");
            body.WriteByte(4);
            byte flags = (byte)(cleanSession ? 0x02 : 0);
            if (username != null) flags |= 0x80;
            if (password != null) flags |= 0x40;
            body.WriteByte(flags);
            body.WriteByte((byte)(keepAlivePeriod >> 8));
            body.WriteByte((byte)keepAlivePeriod);
            WriteString(body, clientId ?? "");
            if (username != null) WriteString(body, username);
            if (password != null) WriteString(body, password);

            tcp = new TcpClient();
            tcp.Connect(brokerHostName, brokerPort);
            tcp.NoDelay = true;
            stream = tcp.GetStream();
            closed = 0;
            tcp.ReceiveTimeout = Timeout;
            Send(CONNECT << 4, body.ToArray());
            byte[] payload;
            int header = ReadPacket(out payload);
            tcp.ReceiveTimeout = 0;
            if (header >> 4 != CONNACK || payload.Length < 2)
            {
                tcp.Close();
                throw new IOException("The broker did not answer CONNECT with CONNACK.");
            }
            byte returnCode = payload[1];
            if (returnCode != MqttMsgConnack.CONN_ACCEPTED)
            {
                tcp.Close();
                return returnCode;
            }

            ClientId = clientId;
            IsConnected = true;
            events = new BlockingCollection<Action>();
            var queue = events;
            new Thread(() =>
            {
                foreach (Action raise in queue.GetConsumingEnumerable())
                {
                    raise();
                }
            }) { IsBackground = true, Name = "MqttClient events" }.Start();
            new Thread(ReadLoop) { IsBackground = true, Name = "MqttClient reader" }.Start();
            if (keepAlivePeriod > 0)
            {
                int period = keepAlivePeriod * 1000;
                // This stub sends PINGREQ only, and closes only when that send fails. It never
                // checks that PINGRESP comes back, while M2Mqtt closes the connection when the
                // broker leaves a ping unanswered.
                keepAliveTimer = new Timer(_ =>
                {
                    if ((DateTime.UtcNow - lastSent).TotalMilliseconds >= period * 0.75)
                    {
                        try { Send(PINGREQ << 4, new byte[0]); } catch (Exception) { Close(); }
                    }
                }, null, period / 2, period / 2);
            }
            return returnCode;
        }

        /// <summary>Subscribes to each topic at the QoS of the same index; returns the message id.</summary>
        public ushort Subscribe(string[] topics, byte[] qosLevels)
        {
            if (topics == null || qosLevels == null || topics.Length == 0 || topics.Length != qosLevels.Length)
            {
                throw new ArgumentException("Topics and QoS levels must be given one for one.");
            }
            ushort id = NewMessageId();
            var body = new MemoryStream();
            body.WriteByte((byte)(id >> 8));
            body.WriteByte((byte)id);
            for (int i = 0; i < topics.Length; i++)
            {
                WriteString(body, topics[i]);
                body.WriteByte(qosLevels[i]);
            }
            // This stub blocks until SUBACK arrives and throws IOException after 30 seconds or on
            // close. M2Mqtt's Subscribe returns the id at once and reports the SUBACK later
            // through its MqttMsgSubscribed event.
            Await(id, (SUBSCRIBE << 4) | 0x02, body.ToArray(), SUBACK);
            return id;
        }

        public ushort Publish(string topic, byte[] message, byte qosLevel, bool retain)
        {
            if (qosLevel > MqttMsgBase.QOS_LEVEL_EXACTLY_ONCE)
            {
                throw new ArgumentException("QoS level must be 0, 1 or 2.");
            }
            ushort id = qosLevel == 0 ? (ushort)0 : NewMessageId();
            var body = new MemoryStream();
            WriteString(body, topic);
            if (qosLevel > 0)
            {
                body.WriteByte((byte)(id >> 8));
                body.WriteByte((byte)id);
            }
            body.Write(message, 0, message.Length);
            int header = (PUBLISH << 4) | (qosLevel << 1) | (retain ? 1 : 0);
            // For QoS 1 and 2, Publish blocks here until the broker's acknowledgements arrive or
            // each wait times out after 30 seconds. M2Mqtt queues the message and returns the id
            // at once.
            if (qosLevel == 0)
            {
                Send(header, body.ToArray());
            }
            else if (qosLevel == 1)
            {
                Await(id, header, body.ToArray(), PUBACK);
            }
            else if (Await(id, header, body.ToArray(), PUBREC))
            {
                Await(id, (PUBREL << 4) | 0x02, new[] { (byte)(id >> 8), (byte)id }, PUBCOMP);
            }
            // This stub raises MqttMsgPublished even when an acknowledgement never came, and its
            // arguments carry no message id or success flag as M2Mqtt's do.
            Raise(() => MqttMsgPublished?.Invoke(this, new MqttMsgPublishedEventArgs()));
            return id;
        }

        public void Disconnect()
        {
            try
            {
                Send(DISCONNECT << 4, new byte[0]);
            }
            finally
            {
                Close();
            }
        }

        private void ReadLoop()
        {
            try
            {
                while (true)
                {
                    byte[] payload;
                    int header = ReadPacket(out payload);
                    int type = header >> 4;
                    if (type == PUBLISH)
                    {
                        Received(header, payload);
                    }
                    else if (type == PUBREL)
                    {
                        ushort id = (ushort)((payload[0] << 8) | payload[1]);
                        lock (stateLock) { receivedExactlyOnce.Remove(id); }
                        Send(PUBCOMP << 4, new[] { payload[0], payload[1] });
                    }
                    else if (type == PUBACK || type == PUBREC || type == PUBCOMP || type == SUBACK)
                    {
                        int id = (payload[0] << 8) | payload[1];
                        Waiter waiter;
                        lock (stateLock)
                        {
                            if (waiters.TryGetValue(id, out waiter) && waiter.ReplyType == type) waiters.Remove(id);
                            else waiter = null;
                        }
                        if (waiter != null)
                        {
                            waiter.Reply = payload;
                            waiter.Done.Set();
                        }
                    }
                    // PINGRESP and anything else only show the broker is alive.
                }
            }
            catch (Exception)
            {
                Close();
            }
        }

        private void Received(int header, byte[] payload)
        {
            int qos = (header >> 1) & 0x03;
            int topicLength = (payload[0] << 8) | payload[1];
            string topic = Encoding.UTF8.GetString(payload, 2, topicLength);
            int pos = 2 + topicLength;
            ushort id = 0;
            if (qos > 0)
            {
                id = (ushort)((payload[pos] << 8) | payload[pos + 1]);
                pos += 2;
            }
            var message = new byte[payload.Length - pos];
            Array.Copy(payload, pos, message, 0, message.Length);
            bool deliver = true;
            if (qos == 1)
            {
                Send(PUBACK << 4, new[] { (byte)(id >> 8), (byte)id });
            }
            else if (qos == 2)
            {
                // This stub delivers a QoS 2 message as soon as its PUBLISH arrives, while M2Mqtt
                // holds it until the broker's PUBREL.
                lock (stateLock) { deliver = receivedExactlyOnce.Add(id); }
                Send(PUBREC << 4, new[] { (byte)(id >> 8), (byte)id });
            }
            if (deliver)
            {
                var args = new MqttMsgPublishEventArgs(topic, message);
                Raise(() => MqttMsgPublishReceived?.Invoke(this, args));
            }
        }

        private bool Await(ushort id, int header, byte[] body, int replyType)
        {
            var waiter = new Waiter { ReplyType = replyType };
            lock (stateLock) { waiters[id] = waiter; }
            Send(header, body);
            if (!waiter.Done.WaitOne(Timeout) || waiter.Reply == null)
            {
                lock (stateLock) { waiters.Remove(id); }
                if (replyType == SUBACK)
                {
                    throw new IOException("The broker did not acknowledge SUBSCRIBE.");
                }
                return false;
            }
            return true;
        }

        private void Raise(Action raise)
        {
            var queue = events;
            if (queue != null && !queue.IsAddingCompleted)
            {
                try { queue.Add(raise); } catch (InvalidOperationException) { }
            }
        }

        private void Close()
        {
            if (Interlocked.Exchange(ref closed, 1) == 1)
            {
                return;
            }
            IsConnected = false;
            keepAliveTimer?.Dispose();
            try { tcp?.Close(); } catch (Exception) { }
            lock (stateLock)
            {
                foreach (var waiter in waiters.Values)
                {
                    waiter.Done.Set();
                }
                waiters.Clear();
            }
            Raise(() => ConnectionClosed?.Invoke(this, EventArgs.Empty));
            events?.CompleteAdding();
        }

        private ushort NewMessageId()
        {
            lock (stateLock)
            {
                nextMessageId = nextMessageId % 65535 + 1;
                return (ushort)nextMessageId;
            }
        }

        private void Send(int header, byte[] body)
        {
            var packet = new MemoryStream();
            packet.WriteByte((byte)header);
            int length = body.Length;
            do
            {
                byte digit = (byte)(length % 128);
                length /= 128;
                if (length > 0) digit |= 0x80;
                packet.WriteByte(digit);
            } while (length > 0);
            packet.Write(body, 0, body.Length);
            lock (writeLock)
            {
                if (stream == null || closed == 1)
                {
                    throw new IOException("The MQTT connection is closed.");
                }
                stream.Write(packet.GetBuffer(), 0, (int)packet.Length);
                stream.Flush();
                lastSent = DateTime.UtcNow;
            }
        }

        private int ReadPacket(out byte[] payload)
        {
            int header = ReadByte();
            int length = 0, multiplier = 1, digit;
            do
            {
                digit = ReadByte();
                length += (digit & 0x7F) * multiplier;
                multiplier *= 128;
            } while ((digit & 0x80) != 0);
            payload = new byte[length];
            int read = 0;
            while (read < length)
            {
                int n = stream.Read(payload, read, length - read);
                if (n <= 0) throw new EndOfStreamException();
                read += n;
            }
            return header;
        }

        private int ReadByte()
        {
            int b = stream.ReadByte();
            if (b < 0) throw new EndOfStreamException();
            return b;
        }

        private static void WriteString(Stream s, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            s.WriteByte((byte)(bytes.Length >> 8));
            s.WriteByte((byte)bytes.Length);
            s.Write(bytes, 0, bytes.Length);
        }

        private class Waiter
        {
            public readonly ManualResetEvent Done = new ManualResetEvent(false);
            public int ReplyType;
            public byte[] Reply;
        }
    }
}
