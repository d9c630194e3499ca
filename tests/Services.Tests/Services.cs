/*
 * Test fixture that runs the notification server, the cloud program and one broker as child
 * processes, and acts as a desktop client over gRPC. The public constructor writes the broker's
 * settings, starts all three processes and blocks until the broker reports a registered server and
 * a cloud connection. The internal constructor makes only a client channel, which the shutdown
 * test uses against its own broker. Call, Stream and Next wrap the gRPC calls with timeouts, and
 * Dispose closes the channel and stops every started process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Google.Protobuf;
using Grpc.Core;
using Xunit;

namespace Broker.Tests
{
    /// <summary>
    /// Starts the notification-server and cloud stand-ins and one broker joined to them, as the
    /// README's start command does, on ports of their own. Needs scripts/certs.sh to have run.
    /// </summary>
    public sealed class Services : IDisposable
    {
        public const string URN = "urn:dnc:test-broker";
        public const int NotifierPort = 8543, ListenPort = 3101, RpcPort = 50151;
        public static readonly string Root = FindRoot();
        public static readonly string Pfx = Path.Combine(Root, "certs", "server.pfx");
        /// <summary>
        /// Checks the notifier's certificate by comparing its hash with the one loaded from the
        /// test PFX.
        /// </summary>
        public readonly HttpClient Notifier;
        public readonly HttpClient Cloud = new HttpClient { BaseAddress = new Uri("https://iot-hub.example") };
        private readonly Process[] processes;
        private readonly Channel channel;

        public Services() : this(RpcPort)
        {
            // The PFX at Pfx, opened with its password, supplies the certificate hash the notifier
            // must present.
            var certificate = X509CertificateLoader.LoadPkcs12FromFile(Pfx, "dnc-test");
            Notifier = new HttpClient(new HttpClientHandler { ServerCertificateCustomValidationCallback = (_, c, _, _) => c.GetCertHashString() == certificate.GetCertHashString() })
            {
                BaseAddress = new Uri($"https://127.0.0.1:{NotifierPort}")
            };
            // Nothing listens on 127.0.0.9: a manual server the broker cannot register with.
            var settings = Settings("broker-test", ListenPort, RpcPort, @"""127.0.0.1"", ""127.0.0.9""", cloud: true);
            processes = new[]
            {
                Start("stubs/NotificationServer/bin/Debug/net10.0/NotificationServer.dll", $"--data stubs/NotificationServer/data.json --cert {Pfx} --password dnc-test --port {NotifierPort}"),
                Start("stubs/CloudServer/bin/Debug/net10.0/CloudServer.dll", $"--accounts stubs/CloudServer/accounts.json --cert {Pfx} --password dnc-test"),
                Start("002_Broker/bin/Debug/net10.0/Broker.dll", settings),
            };
            // Ready once the broker has registered with the server and connected to the cloud.
            try
            {
                // Readiness also requires a LastRegistration other than DateTime.MinValue's
                // string, meaning a registration has completed, not merely been configured.
                Until(() => Call<RegisterRequest, RegisterReply>("Register", new RegisterRequest { Username = "probe", Version = "1" }) is { ConnectedToCloud: true, RegisteredServers.Count: > 0 } reply
                    && reply.RegisteredServers[0].LastRegistration != DateTime.MinValue.ToString(), 60);
            }
            catch
            {
                // A throwing constructor hands no object back, so nothing else would stop the
                // processes already started.
                Dispose();
                throw;
            }
        }

        /// <summary>A desktop client of the broker whose RPC interface is on that port (xunit wants one public constructor).</summary>
        internal Services(int rpcPort)
        {
            // The broker's RPC port is plain gRPC, hence insecure channel credentials.
            channel = new Channel($"127.0.0.1:{rpcPort}", ChannelCredentials.Insecure);
            processes = Array.Empty<Process>();
        }

        /// <summary>Writes a broker settings file with these ports and manual servers; returns its path.</summary>
        public static string Settings(string name, int listenPort, int rpcPort, string manualServers, bool cloud)
        {
            // The file goes to the temp folder under the given name and is overwritten on each
            // run.
            var settings = Path.Combine(Path.GetTempPath(), name + ".json");
            File.WriteAllText(settings, $@"{{ ""NotifierPort"": {NotifierPort}, ""ListenPort"": {listenPort}, ""Certificate"": ""{Pfx}"", ""CertificatePassword"": ""dnc-test"",
                ""RpcPort"": {rpcPort}, ""ManualServers"": [{manualServers}], ""UseDhcp"": false, ""UseCloud"": {(cloud ? "true" : "false")}, ""URN"": ""{URN}"" }}");
            return settings;
        }

        private static string FindRoot()
        {
            var dir = AppContext.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "DNC.sln"))) dir = Path.GetDirectoryName(dir);
            return dir;
        }

        /// <summary>Starts a program of the build; its output goes to a log named after it, or after <paramref name="logName"/>.</summary>
        public static Process Start(string dll, string arguments, string logName = null)
        {
            // Program paths are relative to the repository root, which is also the working
            // directory, so relative paths in the arguments resolve there too.
            var info = new ProcessStartInfo("dotnet", $"{Path.Combine(Root, dll)} {arguments}") { WorkingDirectory = Root, RedirectStandardOutput = true };
            var process = Process.Start(info);
            var log = new StreamWriter(Path.Combine(Path.GetTempPath(), (logName ?? Path.GetFileNameWithoutExtension(dll)) + ".log")) { AutoFlush = true };
            // Output events can arrive on other threads, so writes to the log are locked.
            process.OutputDataReceived += (_, e) => { lock (log) log.WriteLine(e.Data); };
            process.BeginOutputReadLine();
            return process;
        }

        public static void Until(Func<bool> condition, int seconds)
        {
            var end = DateTime.UtcNow.AddSeconds(seconds);
            while (true)
            {
                // Exceptions are swallowed until the deadline passes, then rethrown; a false
                // result past the deadline fails the assertion on the next line.
                try { if (condition()) return; } catch (Exception) { if (DateTime.UtcNow > end) throw; }
                Assert.True(DateTime.UtcNow < end, "condition not met in time");
                Thread.Sleep(250);
            }
        }

        private static Method<TRequest, TReply> Method<TRequest, TReply>(MethodType type, string name)
            where TRequest : class, IMessage<TRequest>, new() where TReply : class, IMessage<TReply>, new()
        {
            // Describes a method of the "Broker.Interface" service with protobuf marshallers, so
            // no generated client class is needed.
            return new Method<TRequest, TReply>(type, "Broker.Interface", name,
                Marshallers.Create<TRequest>(m => m.ToByteArray(), b => new MessageParser<TRequest>(() => new TRequest()).ParseFrom(b)),
                Marshallers.Create<TReply>(m => m.ToByteArray(), b => new MessageParser<TReply>(() => new TReply()).ParseFrom(b)));
        }

        /// <summary>A desktop client's unary call to the broker's RPC interface.</summary>
        public TReply Call<TRequest, TReply>(string name, TRequest request)
            where TRequest : class, IMessage<TRequest>, new() where TReply : class, IMessage<TReply>, new()
        {
            // Blocks for the reply, with a 30-second deadline.
            return new DefaultCallInvoker(channel).BlockingUnaryCall(Method<TRequest, TReply>(MethodType.Unary, name), null, new CallOptions(deadline: DateTime.UtcNow.AddSeconds(30)), request);
        }

        public AsyncServerStreamingCall<TReply> Stream<TRequest, TReply>(string name, TRequest request, CancellationToken cancel = default)
            where TRequest : class, IMessage<TRequest>, new() where TReply : class, IMessage<TReply>, new()
        {
            // Has no deadline; the stream ends only when the broker closes it or the token is
            // cancelled.
            return new DefaultCallInvoker(channel).AsyncServerStreamingCall(Method<TRequest, TReply>(MethodType.ServerStreaming, name), null, new CallOptions(cancellationToken: cancel), request);
        }

        public static async Task<T> Next<T>(IAsyncStreamReader<T> stream, int seconds = 20)
        {
            var move = stream.MoveNext(CancellationToken.None);
            // Fails if no message arrives within the given seconds, 20 by default.
            Assert.True(await Task.WhenAny(move, Task.Delay(seconds * 1000)) == move, "nothing arrived on the stream");
            // A false MoveNext means the stream ended instead of delivering.
            Assert.True(move.Result);
            return stream.Current;
        }

        public static StringContent Json(string json) => new StringContent(json, Encoding.UTF8, "application/json");

        public void Dispose()
        {
            // Closes the client channel first, waiting up to 5 seconds. For a client-only instance
            // the process list is empty, so closing the channel is all that happens.
            channel.ShutdownAsync().Wait(5000);
            foreach (var process in processes)
            {
                Process.Start("kill", $"-TERM {process.Id}").WaitForExit();
                // Each process gets SIGTERM and 10 seconds to exit before its whole process tree
                // is killed.
                if (!process.WaitForExit(10000)) process.Kill(true);
            }
        }
    }

    /// <summary>
    /// Tests in the "services" collection share one Services instance and do not run in parallel
    /// with each other.
    /// </summary>
    [CollectionDefinition("services")]
    public class ServicesCollection : ICollectionFixture<Services> { }
}
