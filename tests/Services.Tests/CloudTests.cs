using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using IOTDevice;
using IOTModels.Message.DNC;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Broker.Tests
{
    /// <summary>The broker's cloud path: another device of the same account talks to it through the cloud stand-in.</summary>
    [Collection("services")]
    public class CloudTests
    {
        private readonly Services services;

        public CloudTests(Services services) { this.services = services; }

        [Fact]
        public async Task PushedNotificationArrivesRemoteAndItsResponseAndActivationsGoThroughTheCloud()
        {
            // The peer's two callbacks put the caller's URN into their replies, so the asserts
            // below can prove that the broker forwarded each call through the cloud under its own
            // URN.
            using var peer = await IOTDeviceTests.Connected("urn:test:peer");
            await peer.AddInvokeCallback<DNCResponseMessage>(m => (JsonConvert.SerializeObject(new DNCResponseReply { Title = "Peer", Body = $"{m.Id} from {m.URN}", Prompt = "" }), 200));
            await peer.AddInvokeCallback<DNCActivateMessage>(m => (JsonConvert.SerializeObject(new DNCActivateReply { Result = "Info", Status = "peer saw " + m.URN }), 200));
            using var cancel = new CancellationTokenSource();
            using var stream = services.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "gina" }, cancel.Token);
            // Gives the stream a second to subscribe before anything is pushed.
            Thread.Sleep(1000);

            var instance = Guid.NewGuid();
            var push = new PushClient(LogManager.GetLogger("tests"));
            push.SetAuth(7, IOTDeviceTests.RemoteKey);
            // Pushes under account 7 with the shared RemoteKey. The reply's Payload is itself a
            // JSON string, which must list gina among the users the notification was sent to.
            var pushed = JObject.Parse(await push.Push(Services.URN, "/", $@"{{""Instance"":""{instance}"",""Priority"":1,""Commands"":[],""Inputs"":[]}}", "application/json"));
            Assert.Equal(200, (int)pushed["Status"]);
            Assert.Contains("gina", JObject.Parse((string)pushed["Payload"])["SentToUsers"].Values<string>());
            Notification received;
            // Skips any other notifications on the stream until the pushed instance arrives.
            do { received = await Services.Next(stream.ResponseStream); } while (received.Instance != instance.ToString());
            Assert.True(received.IsRemote);

            // Id 4 is not one of the pushed notification's inputs (its list is empty). The
            // expected body "4 from <broker URN>" therefore shows the response was answered by the
            // peer's callback, not locally.
            var reply = services.Call<RespondRequest, RespondResult>("Respond", new RespondRequest { InstanceId = instance.ToString(), Id = 4 });
            Assert.Equal(("Peer", $"4 from {Services.URN}"), (reply.Title, reply.Body));

            // A random trigger ID, with the "Info" result and "peer saw" status, shows the
            // activation went to the peer rather than to the notification server.
            var activated = services.Call<ActivateRequest, ActivationResult>("Activate", new ActivateRequest { TriggerID = Guid.NewGuid().ToString(), Title = "", Body = "", SecurityCode = "", Token = "" });
            Assert.Equal(("Info", "peer saw " + Services.URN), (activated.StatusType, activated.Status));
            cancel.Cancel();
            await peer.Close();
        }

        [Fact]
        public async Task ActivateAndRespondFromTheCloudTakeTheBrokersLocalPaths()
        {
            var key = await IOTDeviceTests.Register("urn:test:remote-user");
            var remote = new RemoteClient(LogManager.GetLogger("tests"));
            remote.SetAuth("urn:test:remote-user", key);
            var token = services.Call<LoginRequest, LoginReply>("Login", new LoginRequest { User = "desk", Username = "alice", Password = "alice-pass" }).Token;

            // Success requires the notification server to have this trigger, and, if the trigger
            // needs a code, that code must be 4711.
            var activated = await remote.Activate(new DNCActivateMessage { TriggerId = Guid.Parse("9b8c7d6e-5f4a-4b3c-8d2e-1f0a9b8c7d60"), Body = "remote", SecurityCode = "4711", Token = token });
            Assert.Equal("Success", activated.Result);

            using var cancel = new CancellationTokenSource();
            using var stream = services.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "hank" }, cancel.Token);
            Thread.Sleep(1000);
            var instance = Guid.NewGuid();
            // The server stores this instance with input 2, "Safe". Its reply body "Safe from
            // <URN>" shows the broker forwarded the response with its own URN.
            await services.Notifier.PostAsync("/admin/notify", Services.Json($@"{{""Instance"":""{instance}"",""Priority"":1,""Commands"":[],""Inputs"":[{{""Id"":2,""Action"":""Safe"",""Description"":""""}}]}}"));
            var responded = await remote.Respond(new DNCResponseMessage { InstanceId = instance, Id = 2 });
            Assert.Equal(("Response recorded", $"Safe from {Services.URN}"), (responded.Title, responded.Body));
            // An unknown instance makes the server answer 404, which reaches the remote client as
            // null.
            Assert.Null(await remote.Respond(new DNCResponseMessage { InstanceId = Guid.NewGuid(), Id = 2 }));
            cancel.Cancel();
        }

        [Fact]
        public async Task ReregisterMessageLeadsToAnUpdateTheCloudRecords()
        {
            using var cancel = new CancellationTokenSource();
            using var stream = services.Stream<NotificationRequest, Notification>("GetNotification", new NotificationRequest { Username = "ivy" }, cancel.Token);
            Thread.Sleep(1000);
            await services.Cloud.PostAsync($"/admin/devices/{Services.URN}/messages", Services.Json(@"{""Type"":""ReregisterMessage""}"));
            JToken update = null;
            // The update must eventually include ivy, whose stream is open. Until retries the
            // check with a limit of 20.
            Services.Until(() => (update = JObject.Parse(services.Cloud.GetStringAsync($"/admin/devices/{Services.URN}").Result)["Update"]).HasValues
                && update["Usernames"].Values<string>().Contains("ivy"), 20);
            Assert.Equal(Services.URN, (string)update["URN"]);
            Assert.Equal(Environment.MachineName, (string)update["Hostname"]);
            Assert.False(string.IsNullOrEmpty((string)update["Version"]));
            cancel.Cancel();
        }
    }
}
