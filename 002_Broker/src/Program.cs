/*
 * Runs the broker: Main reads a JSON settings file, starts a loopback gRPC server for desktop
 * clients, starts two background loops that find and contact notification servers, and then blocks
 * in an HTTPS web host that receives their notifications. Concurrent dictionaries hold the shared
 * state: servers by IP, when each is next due, client registrations by username, and the source of
 * each notification instance. ReceiveNotification records that source, and Respond later reads it
 * to answer through the right server or through the cloud. Once a server's reply carries an
 * account and remote key, Contact opens the cloud connection, whose callbacks lead back into
 * ReceiveNotification, ActivateLocally and Respond.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using IOTDevice;
using IOTModels.Message;
using IOTModels.Message.DNC;
using log4net;
using log4net.Config;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

namespace Broker
{
    /// <summary>
    /// Holds the broker's state and joins its parts: the notification servers it registers with,
    /// the desktop clients on the RPC interface, the web host that receives notifications and the
    /// cloud connection.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Set once in Main from the settings file, before the RPC server, the loops and the web
        /// host start to read them.
        /// </summary>
        private static int NotifierPort;
        private static int ListenPort;
        private static int RpcPort;
        private static List<string> ManualServers = new List<string>();
        private static bool UseDhcp;
        private static bool UseCloud;
        private static string URN;
        /// <summary>
        /// This assembly's version, which ThisClient reports to servers and cloud registration and
        /// updates report to the cloud.
        /// </summary>
        private static readonly string Version = Assembly.GetExecutingAssembly().GetName().Version.ToString();

        private static Sender Sender;
        private static RPCInterface Rpc;
        private static Grpc.Core.Server RpcServer;
        /// <summary>
        /// The constructor is told whether the process runs on macOS.
        /// </summary>
        private static readonly AudioHandler Audio = new AudioHandler(RuntimeInformation.IsOSPlatform(OSPlatform.OSX));
        private static IOTClient Cloud;
        private static readonly RemoteClient Remote = new RemoteClient(Logger.Log);
        /// <summary>
        /// Main passes its token to both background loops, and Dispose cancels it to end them and
        /// their delays.
        /// </summary>
        private static readonly CancellationTokenSource Stopping = new CancellationTokenSource();

        /// <summary>Known notification servers by IP, and when each is next contacted.</summary>
        private static readonly ConcurrentDictionary<string, Settings> Servers = new ConcurrentDictionary<string, Settings>();
        /// <summary>
        /// A server with no entry counts as due at once, because GetValueOrDefault gives
        /// DateTime.MinValue, which is never later than now.
        /// </summary>
        private static readonly ConcurrentDictionary<string, DateTime> NextContact = new ConcurrentDictionary<string, DateTime>();
        /// <summary>
        /// Keyed by username. An entry stays after its client disconnects, with Connected set to
        /// false.
        /// </summary>
        private static readonly ConcurrentDictionary<string, global::DNC.ClientRegistration> Clients = new ConcurrentDictionary<string, global::DNC.ClientRegistration>();
        /// <summary>Where each notification instance came from, for Respond.</summary>
        private static readonly ConcurrentDictionary<Guid, (string ip, bool isRemote)> Sources = new ConcurrentDictionary<Guid, (string, bool)>();

        public static void Main(string[] args)
        {
            // log4net is configured from log4net.config next to the binary before anything logs.
            XmlConfigurator.Configure(LogManager.GetRepository(Assembly.GetEntryAssembly()), new FileInfo(Path.Combine(AppContext.BaseDirectory, "log4net.config")));
            // A first argument replaces the default path of broker.json. GetProperty throws on a
            // missing name, so every setting read below is required, except Lockscreen.
            var settingsFile = args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "broker.json");
            using var document = JsonDocument.Parse(File.ReadAllText(settingsFile));
            var settings = document.RootElement;
            NotifierPort = settings.GetProperty("NotifierPort").GetInt32();
            ListenPort = settings.GetProperty("ListenPort").GetInt32();
            RpcPort = settings.GetProperty("RpcPort").GetInt32();
            ManualServers = settings.GetProperty("ManualServers").EnumerateArray().Select(s => s.GetString()).ToList();
            UseDhcp = settings.GetProperty("UseDhcp").GetBoolean();
            UseCloud = settings.GetProperty("UseCloud").GetBoolean();
            URN = settings.GetProperty("URN").GetString();
            if (settings.TryGetProperty("Lockscreen", out var lockscreen))
            {
                Lockscreen.LoadSettingsFromFile(lockscreen);
            }
            // The same certificate serves the outgoing Sender and the HTTPS endpoint that Kestrel
            // opens below.
            var certificate = X509CertificateLoader.LoadPkcs12FromFile(settings.GetProperty("Certificate").GetString(), settings.GetProperty("CertificatePassword").GetString());

            Sender = new Sender(certificate, NotifierPort);
            Rpc = new RPCInterface();
            // The gRPC server listens on the IPv4 loopback address only, without TLS, at RpcPort.
            RpcServer = new Grpc.Core.Server
            {
                Services = { Interface.BindService(Rpc) },
                Ports = { new Grpc.Core.ServerPort("127.0.0.1", RpcPort, Grpc.Core.ServerCredentials.Insecure) }
            };
            RpcServer.Start();
            // Both loops run in the background until Stopping is cancelled. Main goes on to the
            // web host without waiting for them.
            _ = Task.Run(() => Discover(Stopping.Token));
            _ = Task.Run(() => Contact(Stopping.Token));

            // Run blocks until the host shuts down. Kestrel listens on every interface at
            // ListenPort with HTTPS.
            Host.CreateDefaultBuilder()
                .ConfigureServices(services => services.AddHostedService<Worker>())
                .ConfigureWebHostDefaults(web => web.UseStartup<Startup>()
                    .ConfigureKestrel(kestrel => kestrel.ListenAnyIP(ListenPort, listen => listen.UseHttps(certificate))))
                .Build()
                .Run();
        }

        /// <summary>Adds the manual servers and those DHCP names, then waits DHCP's delay for the next round.</summary>
        private static async Task Discover(CancellationToken stop)
        {
            while (!stop.IsCancellationRequested)
            {
                // The list is rebuilt every round. Entries are never removed from Servers, so a
                // server that leaves DHCP stays known.
                var found = ManualServers.Select(ip => (ip, manual: true)).ToList();
                if (UseDhcp)
                {
                    found.AddRange(DHCP.GetServers().Select(ip => (ip, manual: false)));
                }
                foreach (var (ip, manual) in found)
                {
                    // TryAdd leaves an existing entry as it is, so the first flag wins. An IP
                    // listed both manually and by DHCP stays Manual = true, because the manual
                    // entries are added first.
                    Servers.TryAdd(ip, new Settings(ip) { Manual = manual });
                }
                // Cancellation during the wait is swallowed, so the loop goes back to its
                // condition and ends.
                try { await Task.Delay(DHCP.GetTimerDelay(), stop); } catch (TaskCanceledException) { }
            }
        }

        /// <summary>Registers each server that needs it and heartbeats the others every HeartbeatInterval seconds.</summary>
        private static async Task Contact(CancellationToken stop)
        {
            while (!stop.IsCancellationRequested)
            {
                // Due servers are contacted one after another, each awaited, so a slow server
                // delays the rest of the round.
                foreach (var server in Servers.Values.Where(s => NextContact.GetValueOrDefault(s.Ip) <= DateTime.UtcNow))
                {
                    var endpoint = server.Reregister ? Sender.Register : Sender.Heartbeat;
                    var (status, reply) = await Sender.Post(Sender.GetURI(server.Ip, endpoint), ThisClient(server.Ip).Serialize());
                    // A non-OK status, or a reply that Deserialize turns into null, marks the
                    // server for a new registration, and it is retried in 10 seconds.
                    var provided = status == HttpStatusCode.OK ? global::DNC.Client.Deserialize(reply) : null;
                    if (provided == null)
                    {
                        server.Reregister = true;
                        NextContact[server.Ip] = DateTime.UtcNow.AddSeconds(10);
                        continue;
                    }
                    // The new settings keep the Manual flag of the known entry and stamp the time
                    // of this reply.
                    var current = new Settings(provided, server.Ip) { Manual = server.Manual, LastProvided = DateTime.UtcNow };
                    if (server.Reregister)
                    {
                        current.LastRegistration = DateTime.UtcNow;
                        server.Reregister = false;
                    }
                    // Differs must run before Set, which overwrites the values it compares.
                    var changed = server.Differs(current);
                    server.Set(current);
                    server.LastProvided = current.LastProvided;
                    // The server is next due HeartbeatInterval seconds from now. For example, 60
                    // makes the next heartbeat about a minute away, checked on the 1-second tick
                    // below.
                    NextContact[server.Ip] = DateTime.UtcNow.AddSeconds(server.HeartbeatInterval);
                    if (changed)
                    {
                        // Changed settings are queued for every known client, including
                        // disconnected ones, because Clients.Values is not filtered.
                        foreach (var client in Clients.Values)
                        {
                            Rpc.QueueSettings(client, server);
                        }
                    }
                    // A cloud connection is tried only when enabled, when none is running, and
                    // when this server gives a nonzero account and a RemoteKey that parses as a
                    // Guid. It is rechecked on every contact, so a failed attempt is retried
                    // later.
                    if (UseCloud && (Cloud == null || !Cloud.Running) && server.AccountId != 0 && Guid.TryParse(server.RemoteKey, out var remoteKey))
                    {
                        try
                        {
                            await ConnectCloud(server.AccountId, remoteKey);
                        }
                        catch (Exception e)
                        {
                            // Errors are logged, so they do not end the contact loop.
                            Logger.Log.Error("Cloud connection failed", e);
                        }
                    }
                }
                try { await Task.Delay(1000, stop); } catch (TaskCanceledException) { }
            }
        }

        /// <summary>This machine as the servers know it; its IP is the local address that routes to the server.</summary>
        private static global::DNC.Client ThisClient(string serverIp)
        {
            // Connecting a UDP socket sends no packet. It only makes the OS choose a route, so
            // LocalEndPoint gives this machine's address on the interface toward the server.
            // IPAddress.Parse needs the server IP as an IPv4 literal.
            string ip;
            using (var probe = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp))
            {
                probe.Connect(IPAddress.Parse(serverIp), NotifierPort);
                ip = ((IPEndPoint)probe.LocalEndPoint).Address.ToString();
            }
            return new global::DNC.Client
            {
                IP = ip,
                Port = ListenPort,
                URN = URN,
                Hostname = Environment.MachineName,
                Users = Clients.Values.Where(c => c.Connected).Select(c => c.Username).ToList(),
                MachineId = Environment.MachineName,
                Platform = RuntimeInformation.OSDescription,
                Version = Version,
                EnableRemote = UseCloud
            };
        }

        /// <summary>
        /// Servers whose last contact succeeded. The filter is run again on each enumeration, so
        /// callers see the current state.
        /// </summary>
        private static IEnumerable<Settings> Registered => Servers.Values.Where(s => !s.Reregister);

        public static List<Settings> ClientRegistered(global::DNC.ClientRegistration client)
        {
            // For a known username, the stored object is kept and the new values are copied into
            // it with Set. Only a new username stores the given object.
            Clients.AddOrUpdate(client.Username, client, (_, known) => { known.Set(client); return known; });
            // Returns a snapshot list of the registered servers at this moment.
            return Registered.ToList();
        }

        public static bool IsConnectedToCloud()
        {
            return Cloud != null && Cloud.IsConnected;
        }

        public static void OnClientConnected(string username, string version)
        {
            // A new username gets a fresh registration with this version. A known one only gets
            // Connected and LastHeartbeat updated, and its stored version is left as it was.
            Clients.AddOrUpdate(username, _ => new global::DNC.ClientRegistration(username, version), (_, known) =>
            {
                known.Connected = true;
                known.LastHeartbeat = DateTime.UtcNow;
                return known;
            });
        }

        public static void OnClientDisconnected(string username)
        {
            // An unknown username is ignored, and a known entry stays in Clients.
            if (Clients.TryGetValue(username, out var client))
            {
                client.Connected = false;
            }
        }

        public static async Task<string> Login(string user, string username, string password)
        {
            Logger.Log.Info($"Login for {username} (session user {user})");
            var request = new global::DNC.AuthenticationRequest { URN = URN, MachineId = Environment.MachineName, Username = username, Password = password };
            // Registered servers are tried in turn, and the first successful reply's token is
            // returned. The result is an empty string when none succeeds or none is registered.
            foreach (var server in Registered)
            {
                var (status, reply) = await Sender.Post(Sender.GetURI(server.Ip, Sender.Login), request.Serialize(), hideContent: true, hideResponse: true);
                var auth = status == HttpStatusCode.OK ? global::DNC.AuthenticationReply.Deserialize(reply) : null;
                if (auth != null && auth.Success)
                {
                    return auth.Token;
                }
            }
            return "";
        }

        public static async Task<List<global::DNC.Trigger>> GetTriggers(bool full, string token)
        {
            // Triggers are merged by ID across servers. For example, if servers A and B both list
            // trigger X, one object for X is returned with Servers {A, B}. The object kept is the
            // one from the first server that listed it.
            var merged = new Dictionary<Guid, global::DNC.Trigger>();
            foreach (var server in Registered)
            {
                // A null token is sent as empty. full is written with bool.ToString, so the query
                // reads, for example, ?full=False&token=.
                var (status, reply) = await Sender.Get($"{Sender.GetURI(server.Ip, Sender.Triggers)}?full={full}&token={Uri.EscapeDataString(token ?? "")}");
                if (status != HttpStatusCode.OK)
                {
                    continue;
                }
                foreach (var trigger in Newtonsoft.Json.JsonConvert.DeserializeObject<List<global::DNC.Trigger>>(reply))
                {
                    if (!merged.TryGetValue(trigger.ID, out var known))
                    {
                        merged[trigger.ID] = known = trigger;
                    }
                    known.Servers.Add(server.Ip);
                }
            }
            return merged.Values.ToList();
        }

        public static async Task<ActivationResult> Activate(ActivateRequest request)
        {
            var result = await ActivateLocally(request);
            // The cloud is asked only when no local server offers the trigger and the cloud is
            // connected.
            if (result == null && IsConnectedToCloud())
            {
                var message = request.ToIOTModel();
                message.URN = URN;
                message.MachineId = Environment.MachineName;
                var reply = await Remote.Activate(message);
                if (reply != null)
                {
                    result = new ActivationResult { TriggerID = request.TriggerID, StatusType = reply.Result ?? "", Status = reply.Status ?? "" };
                }
            }
            // When neither path gives a result, the caller gets an Error status rather than null.
            return result ?? new ActivationResult { TriggerID = request.TriggerID, StatusType = "Error", Status = "No server offers this trigger" };
        }

        /// <summary>Posts the activation to the servers that offer the trigger; null when none does.</summary>
        private static async Task<ActivationResult> ActivateLocally(ActivateRequest request)
        {
            var activation = request.ToDNCModel();
            activation.URN = URN;
            activation.MachineId = Environment.MachineName;
            // The trigger list is fetched with the caller's token, so only triggers that token can
            // see are found. An unknown ID leaves trigger null, the loop gets an empty set, and
            // the result is null.
            var trigger = (await GetTriggers(false, request.Token)).FirstOrDefault(t => t.ID == activation.TriggerID);
            ActivationResult result = null;
            foreach (var ip in trigger?.Servers ?? new HashSet<string>())
            {
                // Every server that offers the trigger gets the activation. The status code is
                // ignored, and the reported result is that of the last server whose reply
                // deserializes to a response.
                var (_, reply) = await Sender.Post(Sender.GetURI(ip, Sender.Activate), activation.Serialize(), hideContent: true);
                var response = global::DNC.ActivationResponse.Deserialize(reply);
                if (response != null)
                {
                    result = new ActivationResult { TriggerID = request.TriggerID, StatusType = response.Result.ToString(), Status = response.Status ?? "" };
                }
            }
            return result;
        }

        public static async Task<global::DNC.ResponseReply> Respond(RespondRequest request)
        {
            // Guid.Parse throws on a malformed instance ID. An instance that ReceiveNotification
            // never saw gives null.
            var instance = Guid.Parse(request.InstanceId);
            if (!Sources.TryGetValue(instance, out var source))
            {
                return null;
            }
            // A notification that came from the cloud is answered through the cloud. Any other is
            // posted back to the server IP recorded for it.
            if (source.isRemote)
            {
                var message = request.ToIOTModel();
                message.URN = URN;
                var reply = await Remote.Respond(message);
                return reply == null ? null : new global::DNC.ResponseReply { Title = reply.Title ?? "", Body = reply.Body ?? "", Prompt = reply.Prompt ?? "" };
            }
            var response = new global::DNC.ResponseRequest { InstanceId = instance, Id = request.Id, URN = URN };
            var (status, body) = await Sender.Post(Sender.GetURI(source.ip, Sender.Respond), response.Serialize());
            return status == HttpStatusCode.OK ? Newtonsoft.Json.JsonConvert.DeserializeObject<global::DNC.ResponseReply>(body) : null;
        }

        /// <summary>
        /// Hands a notification from a server (or, remote, from the cloud) to every connected client
        /// and starts or stops audio and the lockscreen as its commands ask.
        /// </summary>
        public static global::DNC.NotificationResponse ReceiveNotification(global::DNC.Notification notification, string ip, bool isRemote)
        {
            // The source is recorded first, so Respond can route the answer. A repeated instance
            // overwrites the earlier source.
            Sources[notification.Instance] = (ip, isRemote);
            var connected = Clients.Values.Where(c => c.Connected).ToList();
            var sentToUsers = new List<string>();
            var sentToLockscreen = false;
            // Cloud notifications arrive with an empty ip and use the default ClientSettings
            // threshold. A null ip is turned into "" because ConcurrentDictionary throws on a null
            // key.
            var threshold = Servers.TryGetValue(ip ?? "", out var server) ? server.PriorityThreshold : new global::DNC.ClientSettings().PriorityThreshold;
            var startAudio = notification.Commands.OfType<global::DNC.StartAudioCommand>().FirstOrDefault();
            // Stopping audio comes before any start below, so a notification that carries both
            // ends with the new audio playing.
            if (notification.Commands.OfType<global::DNC.StopAudioCommand>().Any())
            {
                Audio.StopAudio();
            }
            // A clear command takes precedence over showing this notification on the lockscreen.
            if (notification.Commands.OfType<global::DNC.ClearDisplayCommand>().Any())
            {
                Lockscreen.Clear();
            }
            else if (Lockscreen.Enabled && notification.Priority >= threshold)
            {
                // The lockscreen receives the notification as a JSON file in the temp folder,
                // named after its instance ID.
                var file = Path.Combine(Path.GetTempPath(), notification.Instance + ".json");
                File.WriteAllText(file, notification.Serialize());
                sentToLockscreen = Lockscreen.Notify(file, notification.Instance.ToString(), threshold);
            }
            foreach (var client in connected)
            {
                if (startAudio != null)
                {
                    Audio.AddEndpoint(client);
                    // The same command object is rewritten for each client. With clients on ports
                    // 5000 and 5001, StartAudio sees ClientPort 5001.
                    startAudio.ClientPort = client.Port;
                }
                // Only clients for which queuing succeeds are reported back to the sender.
                if (Rpc.QueueNotification(client, notification, ip, isRemote))
                {
                    sentToUsers.Add(client.Username);
                }
            }
            if (startAudio != null)
            {
                // StartAudio is not awaited, so the response returns without waiting for playback.
                _ = Audio.StartAudio(startAudio);
            }
            return new global::DNC.NotificationResponse(sentToUsers, sentToLockscreen);
        }

        private static async Task ConnectCloud(int accountId, Guid remoteKey)
        {
            var register = new RegisterClient(Logger.Log);
            register.SetAuth(accountId, remoteKey);
            var key = await register.Register(RegisterClient.RegisterType.Device, URN, Version);
            // Without a device key, the method returns before creating a client, and Cloud stays
            // as it was.
            if (key == null)
            {
                return;
            }
            // A client that once connected keeps retrying by itself; only a failed one is replaced.
            Cloud = new IOTClient(Logger.Log);
            // On a failed connect, the new unconnected client stays in Cloud, and Remote keeps its
            // earlier auth.
            if (!await Cloud.Connect(URN, key))
            {
                return;
            }
            // Remote calls use the device's URN and key only after the connection succeeds.
            Remote.SetAuth(URN, key);
            await Cloud.AddInvokeCallback<DNCPostMessage>(message =>
            {
                var notification = global::DNC.Notification.Deserialize(message.Payload);
                // Notifications pushed through the cloud are handled as remote with an empty ip,
                // so a later Respond goes back through the cloud.
                return (ReceiveNotification(notification, "", true).Serialize(), 200);
            });
            await Cloud.AddInvokeCallback<DNCActivateMessage>(message =>
            {
                // This calls ActivateLocally, not Activate, so a cloud request never goes back to
                // the cloud. .Result blocks the callback until local servers answer.
                var result = ActivateLocally(new ActivateRequest { TriggerID = message.TriggerId.ToString(), Title = message.Title ?? "", Body = message.Body ?? "", SecurityCode = message.SecurityCode ?? "", Token = message.Token ?? "" }).Result;
                return result == null
                    ? ("Trigger not offered here", 404)
                    : (Newtonsoft.Json.JsonConvert.SerializeObject(new DNCActivateReply { Result = result.StatusType, Status = result.Status }), 200);
            });
            await Cloud.AddInvokeCallback<DNCResponseMessage>(message =>
            {
                // Only notifications that came from a local server are answered. A remote one
                // gives 404 rather than being sent to the cloud again.
                var reply = Sources.TryGetValue(message.InstanceId, out var source) && !source.isRemote
                    ? Respond(new RespondRequest { InstanceId = message.InstanceId.ToString(), Id = message.Id }).Result
                    : null;
                return reply == null
                    ? ("Notification not known here", 404)
                    : (Newtonsoft.Json.JsonConvert.SerializeObject(new DNCResponseReply { Title = reply.Title, Body = reply.Body, Prompt = reply.Prompt }), 200);
            });
            await Cloud.AddMessageCallback<HeartbeatStatusMessage>(message =>
            {
                Logger.Log.Info($"Cloud heartbeat status: active {string.Join(",", message.Active)}; inactive {string.Join(",", message.InActive)}");
                // When the cloud lists this URN as inactive, the registration is sent again.
                if (message.InActive.Contains(URN))
                {
                    _ = UpdateRegistration();
                }
            });
            await Cloud.AddMessageCallback<ReregisterMessage>(message => { _ = UpdateRegistration(); });
            await Cloud.FetchProperties();
            // Heartbeating starts only when HeartbeatEnabled is true after FetchProperties has
            // run.
            if (Cloud.HeartbeatEnabled)
            {
                await Cloud.StartHeatbeating();
            }
        }

        private static async Task UpdateRegistration()
        {
            var reply = await Remote.UpdateRegistration(new DNCUpdateMessage
            {
                URN = URN,
                Version = Version,
                Hostname = Environment.MachineName,
                Usernames = Clients.Values.Where(c => c.Connected).Select(c => c.Username).ToList()
            });
            // The log shows an empty value when no reply came.
            Logger.Log.Info($"Cloud registration updated: {reply?.Success}");
        }

        public static async Task Dispose()
        {
            // Cancelling first ends the background loops before the connections they use are
            // closed.
            Stopping.Cancel();
            Audio.StopAudio();
            if (Cloud != null)
            {
                await Cloud.Close();
                Cloud.Dispose();
            }
            Sender?.Dispose();
            if (RpcServer != null)
            {
                // Desktop clients keep their streams open: end those calls rather than wait for them.
                await RpcServer.KillAsync();
            }
        }
    }
}
