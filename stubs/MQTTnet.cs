// Stands in for MQTTnet 4.x, the MQTT client library, which NuGet does not serve for net48.
// Only the members the app calls: MqttFactory, IMqttClient (ConnectAsync, SubscribeAsync,
// PublishAsync, ApplicationMessageReceivedAsync), the options, subscribe, topic filter and
// message builders, and their results.
// It speaks MQTT 3.1.1 over TcpClient, inside TLS (SslStream, TLS 1.2, the client certificates of
// the TLS options; the server certificate checked by the system's default validation against the
// host name) when the options carry TLS options. Messages go and are subscribed at QoS 0; a ping
// every 15 seconds keeps the connection open.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace MQTTnet
{
    public class MqttFactory
    {
        public Client.IMqttClient CreateMqttClient()
        {
            return new Client.MqttClient();
        }

        public Client.MqttClientSubscribeOptionsBuilder CreateSubscribeOptionsBuilder()
        {
            return new Client.MqttClientSubscribeOptionsBuilder();
        }
    }

    public class MqttApplicationMessage
    {
        public string Topic { get; set; }

        public ArraySegment<byte> PayloadSegment { get; set; }
    }

    public class MqttApplicationMessageBuilder
    {
        private string topic;
        private byte[] payload = new byte[0];

        public MqttApplicationMessageBuilder WithTopic(string topic)
        {
            this.topic = topic;
            return this;
        }

        /// <summary>The text goes as UTF-8.</summary>
        public MqttApplicationMessageBuilder WithPayload(string payload)
        {
            this.payload = Encoding.UTF8.GetBytes(payload ?? string.Empty);
            return this;
        }

        public MqttApplicationMessage Build()
        {
            return new MqttApplicationMessage { Topic = topic, PayloadSegment = new ArraySegment<byte>(payload) };
        }
    }

    public class MqttTopicFilter
    {
        public string Topic { get; set; }

        /// <summary>An MQTT 5 option; MQTT 3.1.1 always delivers a client's own messages back.</summary>
        public bool NoLocal { get; set; }
    }

    public class MqttTopicFilterBuilder
    {
        private readonly MqttTopicFilter filter = new MqttTopicFilter();

        public MqttTopicFilterBuilder WithTopic(string topic)
        {
            filter.Topic = topic;
            return this;
        }

        public MqttTopicFilterBuilder WithNoLocal(bool value)
        {
            filter.NoLocal = value;
            return this;
        }

        public MqttTopicFilter Build()
        {
            return filter;
        }
    }
}

namespace MQTTnet.Client
{
    /// <summary>The CONNACK answer; the values are the MQTT 5 reason codes of the MQTT 3.1.1 return codes.</summary>
    public enum MqttClientConnectResultCode
    {
        Success = 0,
        UnspecifiedError = 128,
        UnsupportedProtocolVersion = 132,
        ClientIdentifierNotValid = 133,
        BadUserNameOrPassword = 134,
        NotAuthorized = 135,
        ServerUnavailable = 136
    }

    public class MqttClientConnectResult
    {
        public MqttClientConnectResultCode ResultCode { get; internal set; }
    }

    public class MqttClientSubscribeResult
    {
    }

    public class MqttClientPublishResult
    {
        public bool IsSuccess { get; internal set; }
    }

    public class MqttApplicationMessageReceivedEventArgs : EventArgs
    {
        internal MqttApplicationMessageReceivedEventArgs(MqttApplicationMessage applicationMessage)
        {
            ApplicationMessage = applicationMessage;
        }

        public MqttApplicationMessage ApplicationMessage { get; private set; }
    }

    public class MqttClientTlsOptions
    {
        internal bool UseTls;
        internal List<X509Certificate2> ClientCertificates = new List<X509Certificate2>();
    }

    public class MqttClientTlsOptionsBuilder
    {
        private readonly MqttClientTlsOptions options = new MqttClientTlsOptions { UseTls = true };

        public MqttClientTlsOptionsBuilder WithClientCertificates(IEnumerable<X509Certificate2> certificates)
        {
            options.ClientCertificates = certificates.ToList();
            return this;
        }

        public MqttClientTlsOptions Build()
        {
            return options;
        }
    }

    public class MqttClientOptions
    {
        internal string Host;
        internal int? Port;
        internal string ClientId = string.Empty;
        internal MqttClientTlsOptions TlsOptions;
    }

    public class MqttClientOptionsBuilder
    {
        private readonly MqttClientOptions options = new MqttClientOptions();

        /// <summary>Without a port: 8883 with TLS, 1883 without.</summary>
        public MqttClientOptionsBuilder WithTcpServer(string host, int? port = null)
        {
            options.Host = host;
            options.Port = port;
            return this;
        }

        public MqttClientOptionsBuilder WithClientId(string clientId)
        {
            options.ClientId = clientId ?? string.Empty;
            return this;
        }

        public MqttClientOptionsBuilder WithTlsOptions(MqttClientTlsOptions tlsOptions)
        {
            options.TlsOptions = tlsOptions;
            return this;
        }

        public MqttClientOptions Build()
        {
            return options;
        }
    }

    public class MqttClientSubscribeOptions
    {
        internal List<MqttTopicFilter> TopicFilters = new List<MqttTopicFilter>();
    }

    public class MqttClientSubscribeOptionsBuilder
    {
        private readonly MqttClientSubscribeOptions options = new MqttClientSubscribeOptions();

        public MqttClientSubscribeOptionsBuilder WithTopicFilter(MqttTopicFilter topicFilter)
        {
            options.TopicFilters.Add(topicFilter);
            return this;
        }

        public MqttClientSubscribeOptions Build()
        {
            return options;
        }
    }

    public interface IMqttClient
    {
        /// <summary>Raised on the client's receiving thread for each message of a subscribed topic.</summary>
        event Func<MqttApplicationMessageReceivedEventArgs, Task> ApplicationMessageReceivedAsync;

        Task<MqttClientConnectResult> ConnectAsync(MqttClientOptions options, CancellationToken cancellationToken = default(CancellationToken));

        Task<MqttClientSubscribeResult> SubscribeAsync(MqttClientSubscribeOptions options, CancellationToken cancellationToken = default(CancellationToken));

        Task<MqttClientPublishResult> PublishAsync(MqttApplicationMessage applicationMessage, CancellationToken cancellationToken = default(CancellationToken));
    }

    internal class MqttClient : IMqttClient
    {
        // MQTT control packet types (the high nibble of the first byte).
        private const int CONNECT = 1, CONNACK = 2, PUBLISH = 3, SUBSCRIBE = 8, SUBACK = 9, PINGREQ = 12;
        private const int KeepAliveSeconds = 15;

        private TcpClient tcp;
        private Stream stream;
        private volatile bool connected;
        private readonly SemaphoreSlim writeLock = new SemaphoreSlim(1, 1);
        private readonly Dictionary<ushort, TaskCompletionSource<byte[]>> pendingSubAcks = new Dictionary<ushort, TaskCompletionSource<byte[]>>();
        private ushort lastPacketId;

        public event Func<MqttApplicationMessageReceivedEventArgs, Task> ApplicationMessageReceivedAsync;

        public async Task<MqttClientConnectResult> ConnectAsync(MqttClientOptions options, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (connected)
                throw new InvalidOperationException("The MQTT client is already connected.");
            bool useTls = options.TlsOptions != null && options.TlsOptions.UseTls;
            TcpClient client = new TcpClient();
            try
            {
                // Cancelling closes the socket, which ends whatever step is waiting.
                using (cancellationToken.Register(() => client.Close()))
                {
                    await client.ConnectAsync(options.Host, options.Port ?? (useTls ? 8883 : 1883)).ConfigureAwait(false);
                    Stream s = client.GetStream();
                    if (useTls)
                    {
                        SslStream ssl = new SslStream(s, false);
                        await ssl.AuthenticateAsClientAsync(options.Host, new X509CertificateCollection(options.TlsOptions.ClientCertificates.ToArray()), SslProtocols.Tls12, false).ConfigureAwait(false);
                        s = ssl;
                    }

                    // CONNECT: protocol "MQTT" level 4 (3.1.1), clean session, keep-alive, client id.
                    List<byte> body = new List<byte>();
                    body.AddRange(EncodeString("MQTT"));
                    body.AddRange(new byte[] { 4, 0x02, KeepAliveSeconds >> 8, KeepAliveSeconds & 0xFF });
                    body.AddRange(EncodeString(options.ClientId));
                    await WritePacketAsync(s, CONNECT << 4, body.ToArray(), cancellationToken).ConfigureAwait(false);

                    Packet connAck = await ReadPacketAsync(s).ConfigureAwait(false);
                    if (connAck.Type != CONNACK || connAck.Body.Length < 2)
                        throw new IOException("The broker did not answer the connect with a CONNACK.");
                    // A refused CONNACK comes back as a result and closes the socket here, while
                    // MQTTnet 4's client throws on a non-success connect result.
                    MqttClientConnectResult result = new MqttClientConnectResult { ResultCode = ToResultCode(connAck.Body[1]) };
                    if (result.ResultCode != MqttClientConnectResultCode.Success)
                    {
                        client.Close();
                        return result;
                    }

                    tcp = client;
                    stream = s;
                    connected = true;
                    Task receiving = Task.Run(ReceiveLoopAsync);
                    Task pinging = Task.Run(KeepAliveLoopAsync);
                    return result;
                }
            }
            catch (Exception) when (cancellationToken.IsCancellationRequested)
            {
                client.Close();
                throw new OperationCanceledException(cancellationToken);
            }
            catch (Exception)
            {
                client.Close();
                throw;
            }
        }

        public async Task<MqttClientSubscribeResult> SubscribeAsync(MqttClientSubscribeOptions options, CancellationToken cancellationToken = default(CancellationToken))
        {
            EnsureConnected();
            ushort packetId = NextPacketId();
            List<byte> body = new List<byte> { (byte)(packetId >> 8), (byte)packetId };
            foreach (MqttTopicFilter filter in options.TopicFilters)
            {
                if (filter.NoLocal)
                    throw new NotSupportedException("No Local is an MQTT 5 option; this client speaks MQTT 3.1.1.");
                body.AddRange(EncodeString(filter.Topic));
                body.Add(0);    // QoS 0
            }

            TaskCompletionSource<byte[]> subAck = new TaskCompletionSource<byte[]>(TaskCreationOptions.RunContinuationsAsynchronously);
            lock (pendingSubAcks)
                pendingSubAcks[packetId] = subAck;
            try
            {
                await SendAsync((SUBSCRIBE << 4) | 0x02, body.ToArray(), cancellationToken).ConfigureAwait(false);
                byte[] answer;
                using (cancellationToken.Register(() => subAck.TrySetCanceled()))
                    answer = await subAck.Task.ConfigureAwait(false);

                // SUBACK: packet id, then one return code per filter; 0x80 is a refusal.
                for (int i = 2; i < answer.Length; i++)
                {
                    if (answer[i] == 0x80)
                        throw new InvalidOperationException("The broker refused the subscription to " + options.TopicFilters[i - 2].Topic + ".");
                }
                return new MqttClientSubscribeResult();
            }
            finally
            {
                lock (pendingSubAcks)
                    pendingSubAcks.Remove(packetId);
            }
        }

        /// <summary>Sends the message at QoS 0: it succeeds once it is written to the connection.</summary>
        public async Task<MqttClientPublishResult> PublishAsync(MqttApplicationMessage applicationMessage, CancellationToken cancellationToken = default(CancellationToken))
        {
            EnsureConnected();
            ArraySegment<byte> payload = applicationMessage.PayloadSegment;
            List<byte> body = new List<byte>(EncodeString(applicationMessage.Topic));
            if (payload.Array != null)
                body.AddRange(payload.Array.Skip(payload.Offset).Take(payload.Count));
            await SendAsync(PUBLISH << 4, body.ToArray(), cancellationToken).ConfigureAwait(false);
            return new MqttClientPublishResult { IsSuccess = true };
        }

        private async Task ReceiveLoopAsync()
        {
            try
            {
                while (true)
                {
                    Packet packet = await ReadPacketAsync(stream).ConfigureAwait(false);
                    if (packet.Type == PUBLISH)
                    {
                        await OnPublishAsync(packet).ConfigureAwait(false);
                    }
                    else if (packet.Type == SUBACK && packet.Body.Length >= 2)
                    {
                        ushort packetId = (ushort)((packet.Body[0] << 8) | packet.Body[1]);
                        TaskCompletionSource<byte[]> subAck;
                        lock (pendingSubAcks)
                            pendingSubAcks.TryGetValue(packetId, out subAck);
                        if (subAck != null)
                            subAck.TrySetResult(packet.Body);
                    }
                    // PINGRESP needs no answer.
                }
            }
            catch (Exception e)
            {
                // A closed connection is only written to the console here; this stub raises no
                // disconnect event as MQTTnet's client does.
                Console.WriteLine("MQTT connection closed: " + e.Message);
            }
            finally
            {
                connected = false;
                tcp.Close();
                lock (pendingSubAcks)
                {
                    foreach (TaskCompletionSource<byte[]> subAck in pendingSubAcks.Values)
                        subAck.TrySetException(new IOException("The MQTT connection was closed."));
                }
            }
        }

        private async Task OnPublishAsync(Packet packet)
        {
            // PUBLISH: topic, a packet id when QoS > 0 (the subscriptions ask for QoS 0, so the
            // broker sends none that needs an acknowledgement), then the payload.
            int qos = (packet.Header >> 1) & 0x03;
            int topicLength = (packet.Body[0] << 8) | packet.Body[1];
            string topic = Encoding.UTF8.GetString(packet.Body, 2, topicLength);
            int start = 2 + topicLength + (qos > 0 ? 2 : 0);
            byte[] payload = new byte[packet.Body.Length - start];
            Buffer.BlockCopy(packet.Body, start, payload, 0, payload.Length);

            Func<MqttApplicationMessageReceivedEventArgs, Task> handlers = ApplicationMessageReceivedAsync;
            if (handlers == null)
                return;
            MqttApplicationMessageReceivedEventArgs args = new MqttApplicationMessageReceivedEventArgs(
                new MqttApplicationMessage { Topic = topic, PayloadSegment = new ArraySegment<byte>(payload) });
            foreach (Func<MqttApplicationMessageReceivedEventArgs, Task> handler in handlers.GetInvocationList())
            {
                try
                {
                    await handler(args).ConfigureAwait(false);
                }
                catch (Exception e)
                {
                    // A handler's fault must not end the connection.
                    Console.WriteLine(e);
                }
            }
        }

        private async Task KeepAliveLoopAsync()
        {
            while (connected)
            {
                await Task.Delay(TimeSpan.FromSeconds(KeepAliveSeconds)).ConfigureAwait(false);
                if (!connected)
                    break;
                try
                {
                    await SendAsync(PINGREQ << 4, new byte[0], CancellationToken.None).ConfigureAwait(false);
                }
                catch (Exception)
                {
                    break;    // the receive loop sees the closed connection
                }
            }
        }

        private void EnsureConnected()
        {
            if (!connected)
                throw new InvalidOperationException("The MQTT client is not connected.");
        }

        private ushort NextPacketId()
        {
            lock (pendingSubAcks)
            {
                lastPacketId = (ushort)(lastPacketId == ushort.MaxValue ? 1 : lastPacketId + 1);
                return lastPacketId;
            }
        }

        private async Task SendAsync(int header, byte[] body, CancellationToken cancellationToken)
        {
            await writeLock.WaitAsync(cancellationToken).ConfigureAwait(false);
            try
            {
                await WritePacketAsync(stream, header, body, cancellationToken).ConfigureAwait(false);
            }
            finally
            {
                writeLock.Release();
            }
        }

        private static MqttClientConnectResultCode ToResultCode(byte returnCode)
        {
            switch (returnCode)
            {
                case 0: return MqttClientConnectResultCode.Success;
                case 1: return MqttClientConnectResultCode.UnsupportedProtocolVersion;
                case 2: return MqttClientConnectResultCode.ClientIdentifierNotValid;
                case 3: return MqttClientConnectResultCode.ServerUnavailable;
                case 4: return MqttClientConnectResultCode.BadUserNameOrPassword;
                case 5: return MqttClientConnectResultCode.NotAuthorized;
                default: return MqttClientConnectResultCode.UnspecifiedError;
            }
        }

        private static byte[] EncodeString(string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text ?? string.Empty);
            byte[] encoded = new byte[bytes.Length + 2];
            encoded[0] = (byte)(bytes.Length >> 8);
            encoded[1] = (byte)bytes.Length;
            Buffer.BlockCopy(bytes, 0, encoded, 2, bytes.Length);
            return encoded;
        }

        private static async Task WritePacketAsync(Stream s, int header, byte[] body, CancellationToken cancellationToken)
        {
            // Fixed header: type and flags, then the remaining length, 7 bits a byte.
            List<byte> packet = new List<byte> { (byte)header };
            int length = body.Length;
            do
            {
                byte digit = (byte)(length % 128);
                length /= 128;
                packet.Add(length > 0 ? (byte)(digit | 0x80) : digit);
            } while (length > 0);
            packet.AddRange(body);
            byte[] bytes = packet.ToArray();
            await s.WriteAsync(bytes, 0, bytes.Length, cancellationToken).ConfigureAwait(false);
            await s.FlushAsync(cancellationToken).ConfigureAwait(false);
        }

        private static async Task<Packet> ReadPacketAsync(Stream s)
        {
            byte[] one = new byte[1];
            await ReadExactAsync(s, one, 1).ConfigureAwait(false);
            int header = one[0];
            int length = 0, multiplier = 1;
            do
            {
                await ReadExactAsync(s, one, 1).ConfigureAwait(false);
                length += (one[0] & 0x7F) * multiplier;
                multiplier *= 128;
                if (multiplier > 128 * 128 * 128 * 128)
                    throw new IOException("Malformed MQTT remaining length.");
            } while ((one[0] & 0x80) != 0);
            byte[] body = new byte[length];
            await ReadExactAsync(s, body, length).ConfigureAwait(false);
            return new Packet { Header = header, Body = body };
        }

        private static async Task ReadExactAsync(Stream s, byte[] buffer, int count)
        {
            int done = 0;
            while (done < count)
            {
                int read = await s.ReadAsync(buffer, done, count - done).ConfigureAwait(false);
                if (read == 0)
                    throw new EndOfStreamException("The broker closed the connection.");
                done += read;
            }
        }

        private class Packet
        {
            public int Header;
            public byte[] Body;

            public int Type
            {
                get { return Header >> 4; }
            }
        }
    }
}
