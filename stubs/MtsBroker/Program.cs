// Stands in for the MTS (machine test server) that the UK build's MTS forms (frmMTSVehicle,
// frmMTS) talk to: an MQTT broker with TLS on 127.0.0.1:8883 that asks for a client certificate,
// and a way to publish a work order to the program's topic.
//   MtsBroker serve <certs folder>
//       makes a CA, the broker's certificate (localhost, 127.0.0.1) and a client certificate and
//       key for this run, writes ca.crt, client.crt, client.key and mts.properties (the seven lines
//       the program reads) into the folder, then runs the broker and prints every message
//       published through it, until it is stopped.
//   MtsBroker publish <certs folder> <work order JSON>
//       publishes the work order on "[5]/in/[4]" of the folder's mts.properties.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Threading.Tasks;
using MQTTnet;
using MQTTnet.Server;

namespace MtsBroker
{
    /// <summary>
    /// Serve makes a new CA key and self-signed CA on each run, has Issue sign a server certificate
    /// (server-auth usage, localhost and loopback names) and a client certificate (client-auth
    /// usage) with it, writes the client's files, then runs an MQTT broker that logs each connect,
    /// subscribe, publish and disconnect until the process ends. IssuedBy is the trust check on
    /// both sides: the broker passes each client certificate through it, and Publish passes the
    /// broker's certificate through it, so a certificate is accepted only if it chains to the CA of
    /// that run. Publish can therefore connect only with a folder written by the Serve now running.
    /// It finds the certificate files, app id and device id by their position in mts.properties
    /// once blank lines are dropped.
    /// </summary>
    internal static class Program
    {
        private const int Port = 8883;

        private static async Task<int> Main(string[] args)
        {
            if (args.Length == 2 && args[0] == "serve")
                return await Serve(args[1]);
            if (args.Length == 3 && args[0] == "publish")
                return await Publish(args[1], args[2]);
            Console.Error.WriteLine("usage: MtsBroker serve <certs folder> | publish <certs folder> <work order JSON>");
            return 2;
        }

        private static async Task<int> Serve(string certsFolder)
        {
            Directory.CreateDirectory(certsFolder);
            DateTimeOffset from = DateTimeOffset.UtcNow.AddDays(-1), to = DateTimeOffset.UtcNow.AddDays(30);

            using RSA caKey = RSA.Create(2048);
            CertificateRequest caRequest = new CertificateRequest("CN=MTS stand-in CA", caKey, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            caRequest.CertificateExtensions.Add(new X509BasicConstraintsExtension(true, false, 0, true));
            caRequest.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.KeyCertSign | X509KeyUsageFlags.CrlSign, true));
            X509Certificate2 ca = caRequest.CreateSelfSigned(from, to);

            SubjectAlternativeNameBuilder names = new SubjectAlternativeNameBuilder();
            names.AddDnsName("localhost");
            names.AddIpAddress(IPAddress.Loopback);
            X509Certificate2 serverCert = Issue(ca, caKey, "CN=localhost", "1.3.6.1.5.5.7.3.1", names, out RSA serverKey);
            X509Certificate2 clientCert = Issue(ca, caKey, "CN=V123456", "1.3.6.1.5.5.7.3.2", null, out RSA clientKey);

            File.WriteAllText(Path.Combine(certsFolder, "ca.crt"), ca.ExportCertificatePem() + "\n");
            File.WriteAllText(Path.Combine(certsFolder, "client.crt"), clientCert.ExportCertificatePem() + "\n");
            File.WriteAllText(Path.Combine(certsFolder, "client.key"), clientKey.ExportRSAPrivateKeyPem() + "\n");
            // The program takes the text after the first "=" of each line, in this order: server,
            // client id and site number, certificate file, key file, test device id, app id, user.
            File.WriteAllLines(Path.Combine(certsFolder, "mts.properties"), new[]
            {
                "serverUrl=localhost", "siteNumber=V123456", "certificate=client.crt", "privateKey=client.key",
                "testDeviceId=TD0001", "appId=mts", "username=examiner"
            });

            MqttServerOptions options = new MqttServerOptionsBuilder()
                .WithoutDefaultEndpoint()
                .WithEncryptedEndpoint()
                .WithEncryptedEndpointBoundIPAddress(IPAddress.Loopback)
                .WithEncryptedEndpointBoundIPV6Address(IPAddress.None)
                .WithEncryptedEndpointPort(Port)
                .WithEncryptionCertificate(X509CertificateLoader.LoadPkcs12(serverCert.CopyWithPrivateKey(serverKey).Export(X509ContentType.Pfx), null))
                .WithClientCertificate((sender, certificate, chain, errors) => IssuedBy(ca, certificate), true)
                .Build();
            MqttServer server = new MqttServerFactory().CreateMqttServer(options);
            server.ClientConnectedAsync += e => Log("connected: " + e.ClientId);
            server.ClientSubscribedTopicAsync += e => Log("subscribed: " + e.ClientId + " " + e.TopicFilter.Topic);
            server.InterceptingPublishAsync += e => Log("published by " + e.ClientId + " on " + e.ApplicationMessage.Topic + ": " + e.ApplicationMessage.ConvertPayloadToString());
            server.ClientDisconnectedAsync += e => Log("disconnected: " + e.ClientId);
            await server.StartAsync();
            await Log("MTS broker on 127.0.0.1:" + Port + ", certificates and mts.properties in " + Path.GetFullPath(certsFolder));
            await Task.Delay(Timeout.Infinite);
            return 0;
        }

        private static X509Certificate2 Issue(X509Certificate2 ca, RSA caKey, string subject, string usage, SubjectAlternativeNameBuilder names, out RSA key)
        {
            key = RSA.Create(2048);
            CertificateRequest request = new CertificateRequest(subject, key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            request.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, false));
            request.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment, true));
            request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid(usage) }, false));
            if (names != null)
                request.CertificateExtensions.Add(names.Build());
            byte[] serial = RandomNumberGenerator.GetBytes(8);
            serial[0] &= 0x7F;
            return request.Create(ca.SubjectName, X509SignatureGenerator.CreateForRSA(caKey, RSASignaturePadding.Pkcs1),
                DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(30), serial);
        }

        private static bool IssuedBy(X509Certificate2 ca, X509Certificate certificate)
        {
            if (certificate == null)
                return false;
            using X509Chain chain = new X509Chain();
            chain.ChainPolicy.TrustMode = X509ChainTrustMode.CustomRootTrust;
            chain.ChainPolicy.CustomTrustStore.Add(ca);
            chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
            return chain.Build(new X509Certificate2(certificate));
        }

        private static async Task<int> Publish(string certsFolder, string workOrder)
        {
            string[] properties = File.ReadAllLines(Path.Combine(certsFolder, "mts.properties"))
                .Where(line => line.Length > 0).Select(line => line.Substring(line.IndexOf('=') + 1)).ToArray();
            X509Certificate2 ca = X509CertificateLoader.LoadCertificateFromFile(Path.Combine(certsFolder, "ca.crt"));
            X509Certificate2 clientCert = X509Certificate2.CreateFromPemFile(Path.Combine(certsFolder, properties[2]), Path.Combine(certsFolder, properties[3]));
            string topic = properties[5] + "/in/" + properties[4];

            using IMqttClient client = new MqttClientFactory().CreateMqttClient();
            MqttClientOptions options = new MqttClientOptionsBuilder()
                .WithTcpServer("127.0.0.1", Port)
                .WithClientId("mts-stand-in-" + Environment.ProcessId)
                .WithTlsOptions(tls => tls.UseTls()
                    .WithClientCertificates(new[] { X509CertificateLoader.LoadPkcs12(clientCert.Export(X509ContentType.Pfx), null) })
                    .WithCertificateValidationHandler(e => IssuedBy(ca, e.Certificate)))
                .Build();
            await client.ConnectAsync(options);
            await client.PublishAsync(new MqttApplicationMessageBuilder().WithTopic(topic).WithPayload(workOrder).Build());
            await client.DisconnectAsync();
            Console.WriteLine("work order published on " + topic);
            return 0;
        }

        private static Task Log(string text)
        {
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss ") + text);
            return Task.CompletedTask;
        }
    }
}
