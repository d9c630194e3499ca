/*
 * Exercises the running broker end to end through its gRPC interface, as a desktop client would.
 * The "services" collection shares one fixture: a broker joined to the notification server and
 * cloud programs. Unary calls cover registration, login, triggers, activation and responses. For
 * GetNotification and GetSettings, the test opens the stream, sleeps so the broker can register
 * the caller, and then pushes data through the notifier's admin endpoints that must arrive on it.
 * One test starts a second broker of its own to check shutdown, and a test that changes server
 * settings restores them afterwards.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Broker.Tests
{
    /// <summary>The broker's jobs, through its RPC interface as a desktop client uses it.</summary>
    [Collection("services")]
    public class ProgramTests
    {
        /// <summary>
        /// Two trigger IDs the notification server's data is expected to list; later tests expect
        /// only Lockdown to require a security code.
        /// </summary>
        private const string FireDrill = "6a4f3c1e-2b5d-4e8f-9a10-1c2d3e4f5a60", Lockdown = "9b8c7d6e-5f4a-4b3c-8d2e-1f0a9b8c7d60";
        private readonly Services services;

        public ProgramTests(Services services) { this.services = services; }

        /// <summary>
        /// Logs in with valid credentials on every call, so each test gets a fresh token rather
        /// than sharing one.
        /// </summary>
        private string Token() => services.Call<LoginRequest, LoginReply>("Login", new LoginRequest { User = "desk", Username = "alice", Password = "alice-pass" }).Token;

        /// <summary>
        /// Builds the JSON the notifier's /admin/notify endpoint takes: one Text command and one
        /// input whose Id 1 a later Respond call sends back. Braces are doubled because the string
        /// is interpolated.
        /// </summary>
        private static string Notification(Guid instance, int priority = 5) =>
            $@"{{""Instance"":""{instance}"",""Priority"":{priority},""Commands"":[{{""CommandType"":""Text"",""Title"":""Drill"",""Body"":""Leave now"",""Prompt"":""OK?"",""Color"":""red""}}],""Inputs"":[{{""Id"":1,""Action"":""Ack"",""Description"":""Seen""}}]}}";

        [Fact]
        public void RegisterAndHeartbeatReturnTheRegisteredServerAndCloudState()
        {
            // The fixture's settings name two manual servers, but nothing answers on the second
            // one.
            var reply = services.Call<RegisterRequest, RegisterReply>("Register", new RegisterRequest { Username = "carol", Version = "2.0" });
            // So exactly one server is expected here.
            var server = Assert.Single(reply.RegisteredServers);
            Assert.Equal("127.0.0.1", server.Ip);
            Assert.Equal("0b7e1c52-3a44-4f0e-8a8e-6a1d2f9c4b10", server.Id);
            Assert.True(reply.ConnectedToCloud);
            Assert.NotNull(services.Call<HeartbeatRequest, HeartbeatReply>("Heartbeat", new HeartbeatRequest { Username = "carol", Version = "2.0" }));
            Assert.NotNull(services.Call<EmptyRequest, EmptyReply>("Clear", new EmptyRequest()));
        }

        [Fact]
        public async Task StopEndsOpenNotificationStreamsAndTheServiceWithinSeconds()
        {
            // Runs a second broker on ports one above the fixture's, with no manual servers and no
            // cloud, so stopping it leaves the shared broker alone. It logs to broker-stop.log in
            // the temp folder.
            var broker = Services.Start("002_Broker/bin/Debug/net10.0/Broker.dll", Services.Settings("broker-stop", Services.ListenPort + 1, Services.RpcPort + 1, "", cloud: false), "broker-stop");
            using var desktop = new Services(Services.RpcPort + 1);
            try
            {
                // Register is retried for up to 60 seconds because the new process needs time
                // before its RPC port answers.
                Services.Until(() => desktop.Call<RegisterRequest, RegisterReply>("Register", new RegisterRequest { Username = "kim", Version = "1" }) != null, 60);
                using var stream = desktop.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "kim" });
                // The read is started before the broker is signalled, so the test sees how an
                // already pending read ends.
                var next = stream.ResponseStream.MoveNext(CancellationToken.None);
                Thread.Sleep(1000);
                // Sends SIGTERM rather than killing the process, so the broker runs its own
                // shutdown path.
                Process.Start("kill", $"-TERM {broker.Id}").WaitForExit();
                Assert.True(broker.WaitForExit(5000), "the broker did not stop");
                // The call without a timeout also waits for redirected output to drain, so the log
                // check below sees the final lines.
                broker.WaitForExit(); // and for its last output lines to reach the log
                Assert.True(await Task.WhenAny(next, Task.Delay(5000)) == next, "the stream stayed open");
                // A faulted read or MoveNext returning false both count as the stream having
                // ended.
                Assert.True(next.IsFaulted || !next.Result);
                Assert.Contains("Service shut down", System.IO.File.ReadAllText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "broker-stop.log")));
            }
            finally
            {
                // Kills the process tree only when a failed assertion left the broker running.
                if (!broker.HasExited) broker.Kill(true);
            }
        }

        [Fact]
        public void LoginReturnsTheServersTokenAndFailsOnAWrongPassword()
        {
            // The server's token is expected to be 32 characters long.
            Assert.Equal(32, Token().Length);
            var wrong = services.Call<LoginRequest, LoginReply>("Login", new LoginRequest { User = "desk", Username = "alice", Password = "nope" });
            // A wrong password comes back as a reply with Success false, not as an RPC error.
            Assert.False(wrong.Success);
        }

        [Fact]
        public void GetTriggersListsTheServersTriggersOnlyForAValidToken()
        {
            var triggers = services.Call<TriggerRequest, TriggerReply>("GetTriggers", new TriggerRequest { Username = "alice", Full = true, Token = Token() }).Triggers;
            Assert.Equal(new[] { "Fire drill", "Lockdown" }, triggers.Select(t => t.Name).OrderBy(n => n));
            Assert.True(triggers.Single(t => t.ID == Lockdown).RequiresSecurityCode);
            // A token the broker does not know yields an empty trigger list rather than a failed
            // call.
            Assert.Empty(services.Call<TriggerRequest, TriggerReply>("GetTriggers", new TriggerRequest { Username = "alice", Full = true, Token = "forged" }).Triggers);
        }

        [Fact]
        public void ActivateChecksTheSecurityCodeAndUnknownTriggers()
        {
            var token = Token();
            ActivationResult Activate(string trigger, string code) =>
                services.Call<ActivateRequest, ActivationResult>("Activate", new ActivateRequest { TriggerID = trigger, Title = "", Body = "test", SecurityCode = code, Token = token });
            // FireDrill needs no code, so an empty one succeeds.
            Assert.Equal("Success", Activate(FireDrill, "").StatusType);
            // Lockdown requires a code; "0000" is refused with this exact status, while "4711" is
            // accepted.
            var refused = Activate(Lockdown, "0000");
            Assert.Equal(("Error", "Wrong security code"), (refused.StatusType, refused.Status));
            Assert.Equal("Success", Activate(Lockdown, "4711").StatusType);
            // A random GUID names no trigger, so the broker answers with an Error status instead
            // of throwing.
            Assert.Equal("Error", Activate(Guid.NewGuid().ToString(), "").StatusType);
        }

        [Fact]
        public async Task PostedNotificationReachesConnectedUsersOnlyAndRespondGoesBackToItsServer()
        {
            // dave reconnects: his first stream ends after the second has opened.
            using var daveFirst = new CancellationTokenSource();
            // The first of dave's two streams is kept so it can be cancelled once the second has
            // opened.
            var daveFirstStream = services.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "dave" }, daveFirst.Token);
            Thread.Sleep(500);
            using var dave = new CancellationTokenSource();
            using var daveStream = services.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "dave" }, dave.Token);
            using var erin = new CancellationTokenSource();
            var erinStream = services.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "erin" }, erin.Token);
            Thread.Sleep(1000);
            // Ending dave's older stream must not unregister him while his newer stream stays
            // open; erin has no stream left.
            daveFirst.Cancel();
            daveFirstStream.Dispose();
            erin.Cancel();
            erinStream.Dispose();
            // Gives the broker time to notice both closed streams before the post.
            Thread.Sleep(1500);

            var instance = Guid.NewGuid();
            // The notifier answers with one JSON string per broker, keyed by the broker's URN;
            // that string lists the users the notification was sent to.
            var answers = JObject.Parse(await (await services.Notifier.PostAsync("/admin/notify", Services.Json(Notification(instance)))).Content.ReadAsStringAsync());
            var sentTo = JObject.Parse((string)answers[Services.URN])["SentToUsers"].Values<string>().ToList();
            Assert.Contains("dave", sentTo);
            Assert.DoesNotContain("erin", sentTo);

            Notification received;
            // Skips earlier notifications on the stream until the one just posted arrives.
            do { received = await Services.Next(daveStream.ResponseStream); } while (received.Instance != instance.ToString());
            // The broker fills in the server it came from and marks it as not remote.
            Assert.Equal(("127.0.0.1", false, "Drill"), (received.ServerIp, received.IsRemote, received.Commands[0].TextCommand.Title));
            Assert.Equal("Ack", received.Inputs[0].Action);

            // Input Id 1 matches the Ack input in the posted notification.
            var reply = services.Call<RespondRequest, RespondResult>("Respond", new RespondRequest { InstanceId = received.Instance, Id = 1 });
            // The reply text shows the server received "Ack" together with the broker's URN,
            // proving the response travelled back to it.
            Assert.Equal(("Response recorded", $"Ack from {Services.URN}"), (reply.Title, reply.Body));
            dave.Cancel();
        }

        [Fact]
        public async Task StartAudioForwardsTheSourceToEachClientsPortUntilStopped()
        {
            using var cancel = new CancellationTokenSource();
            using var stream = services.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "jill" }, cancel.Token);
            Thread.Sleep(1000);
            // Binding port 0 lets the system pick a free UDP port. The socket is closed straight
            // away so the broker can bind that port as the audio source.
            var source = new System.Net.Sockets.UdpClient(0);
            var port = ((System.Net.IPEndPoint)source.Client.LocalEndPoint).Port;
            source.Dispose();
            string Audio(string type) => $@"{{""Instance"":""{Guid.NewGuid()}"",""Priority"":1,""Commands"":[{{""CommandType"":""{type}"",""Address"":""127.0.0.1"",""Port"":{port},""IsMulticast"":false}}],""Inputs"":[]}}";

            await services.Notifier.PostAsync("/admin/notify", Services.Json(Audio("Start_Rx_Audio")));
            Notification received;
            do { received = await Services.Next(stream.ResponseStream); } while (received.Commands.Count == 0 || received.Commands[0].StartAudioCommand == null);
            // The broker reports the local port it forwards to in the StartAudioCommand it sends
            // to the client.
            using var client = new System.Net.Sockets.UdpClient(new System.Net.IPEndPoint(System.Net.IPAddress.Loopback, received.Commands[0].StartAudioCommand.ClientPort));
            using var sender = new System.Net.Sockets.UdpClient();
            var heard = client.ReceiveAsync();
            // Sends repeatedly, up to 40 times 250 ms (about 10 seconds), because the broker may
            // not yet be listening on the source port when the first packet goes out.
            for (int i = 0; i < 40 && !heard.IsCompleted; i++)
            {
                sender.Send(new byte[] { 1, 2, 3 }, 3, "127.0.0.1", port);
                await Task.WhenAny(heard, Task.Delay(250));
            }
            Assert.True(heard.IsCompleted, "no audio reached the client's port");
            Assert.Equal(new byte[] { 1, 2, 3 }, heard.Result.Buffer);

            await services.Notifier.PostAsync("/admin/notify", Services.Json(Audio("Stop_Rx_Audio")));
            // Binding the source port throws while the broker still holds it. Until swallows those
            // errors for up to 10 seconds, so success means the Stop command released the port.
            Services.Until(() => { new System.Net.Sockets.UdpClient(port).Dispose(); return true; }, 10);
            cancel.Cancel();
        }

        [Fact]
        public async Task BadNotificationBodyIsAnsweredWithAnError()
        {
            // Posts straight to the broker's listen port and accepts any certificate, since only
            // the broker's answer matters here.
            var broker = new HttpClient(new HttpClientHandler { ServerCertificateCustomValidationCallback = (_, _, _, _) => true });
            var reply = await broker.PostAsync($"https://127.0.0.1:{Services.ListenPort}/Notification/127.0.0.1", Services.Json("{not json"));
            // Unparseable JSON must yield HTTP 400 with a body carrying a Message field.
            Assert.Equal(400, (int)reply.StatusCode);
            Assert.Contains("Message", await reply.Content.ReadAsStringAsync());
        }

        [Fact]
        public async Task ChangedHeartbeatSettingsArriveOnGetSettings()
        {
            using var cancel = new CancellationTokenSource();
            using var stream = services.Stream<SettingsRequest, Server>("GetSettings", new SettingsRequest { Username = "frank" }, cancel.Token);
            Thread.Sleep(1000);
            // Reads the server's current settings from its data file, so only the threshold
            // changes in the PUT.
            var data = JObject.Parse(System.IO.File.ReadAllText(System.IO.Path.Combine(Services.Root, "stubs/NotificationServer/data.json")))["Settings"];
            data["PriorityThreshold"] = 3;
            try
            {
                Assert.True((await services.Notifier.PutAsync("/admin/settings", Services.Json(data.ToString()))).IsSuccessStatusCode);
                Server settings;
                // Earlier settings may arrive first; the loop waits until the pushed threshold of
                // 3 shows up.
                do { settings = await Services.Next(stream.ResponseStream); } while (settings.PriorityThreshold != 3);
                Assert.Equal("127.0.0.1", settings.Ip);
            }
            finally
            {
                // Puts the threshold back to 8 even when an assertion fails, so later tests see
                // the usual settings.
                data["PriorityThreshold"] = 8;
                await services.Notifier.PutAsync("/admin/settings", Services.Json(data.ToString()));
                cancel.Cancel();
            }
        }
    }
}
