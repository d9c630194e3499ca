using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using IOTDevice;
using IOTModels.Message;
using IOTModels.Message.DNC;
using log4net;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Broker.Tests
{
    /// <summary>The device library's jobs against the cloud stand-in.</summary>
    [Collection("services")]
    public class IOTDeviceTests
    {
        /// <summary>
        /// The account key shared by every registration and push in these tests, together with
        /// account id 7.
        /// </summary>
        public static readonly Guid RemoteKey = Guid.Parse("5f0c2a4e-8d1b-4c7e-9a3f-2b6d8e1f4a90");
        private static readonly ILog Log = LogManager.GetLogger("tests");
        private readonly Services services;

        public IOTDeviceTests(Services services) { this.services = services; }

        /// <summary>
        /// Returns the device key the cloud issues for the URN. A refused registration yields null,
        /// as RegisterReturnsAKeyAndNullWhenRefused asserts.
        /// </summary>
        public static async Task<string> Register(string urn, Guid? key = null)
        {
            var register = new RegisterClient(Log);
            register.SetAuth(7, key ?? RemoteKey);
            return await register.Register(RegisterClient.RegisterType.Device, urn, "1.2.3");
        }

        public static async Task<IOTClient> Connected(string urn)
        {
            var client = new IOTClient(Log);
            Assert.True(await client.Connect(urn, await Register(urn)));
            return client;
        }

        private JObject Device(string urn) => JObject.Parse(services.Cloud.GetStringAsync("/admin/devices/" + urn).Result);

        private async Task<JObject> Invoke(string urn, string method, string payload) =>
            JObject.Parse(await (await services.Cloud.PostAsync($"/admin/devices/{urn}/methods/{method}", Services.Json(payload))).Content.ReadAsStringAsync());

        [Fact]
        public async Task RegisterReturnsAKeyAndNullWhenRefused()
        {
            var key = await Register("urn:test:register");
            Assert.False(string.IsNullOrEmpty(key));
            // Registering the same URN again returns the same key, and a key that is not the
            // account's is refused.
            Assert.Equal(key, await Register("urn:test:register"));
            Assert.Null(await Register("urn:test:register", Guid.NewGuid()));
        }

        [Fact]
        public async Task ConnectReportsStatusAndRefusesAWrongKey()
        {
            var urn = "urn:test:connect";
            var key = await Register(urn);
            using var client = new IOTClient(Log);
            var statuses = new List<bool>();
            client.OnStatusChanged += (_, e) => statuses.Add(e.IsConnected);
            // The failed Connect adds no status event, because the list ends up exactly true, then
            // false.
            Assert.False(await client.Connect(urn, "wrong-key"));
            Assert.True(await client.Connect(urn, key));
            Assert.True(client.IsConnected && client.Running);
            Assert.True((bool)Device(urn)["Connected"]);
            var received = 0;
            await client.AddMessageCallback<ReregisterMessage>(m => received++);
            await client.Disconnect();
            Assert.Equal(new[] { true, false }, statuses);
            Assert.False((bool)Device(urn)["Connected"]);
            // Disconnecting stops the receive loop too.
            await services.Cloud.PostAsync($"/admin/devices/{urn}/messages", Services.Json(@"{""Type"":""ReregisterMessage""}"));
            // Gives a still-running receive loop time to deliver the message, so a count of 0 is
            // meaningful.
            Thread.Sleep(1500);
            Assert.Equal(0, received);
        }

        [Fact]
        public async Task ConnectingAgainReplacesTheClientAndItsLoops()
        {
            var urn = "urn:test:reconnect";
            var key = await Register(urn);
            // The twin is set before connecting, so FetchProperties reads a one-second heartbeat
            // interval.
            await services.Cloud.PutAsync($"/admin/devices/{urn}/twin", Services.Json(@"{""heartbeatConfig"":{""enabled"":true,""interval"":1000}}"));
            using var client = new IOTClient(Log);
            Assert.True(await client.Connect(urn, key));
            await client.FetchProperties();
            Assert.True(await client.Connect(urn, key));
            Assert.True(await client.Connect(urn, key));
            // Only the last client answers methods, and one heartbeat loop runs.
            await client.AddInvokeCallback<DNCPostMessage>(m => ("ok", 200));
            // Each of the four calls must reach the callback registered after the third Connect
            // and get 200.
            for (int i = 0; i < 4; i++) Assert.Equal(200, (int)(await Invoke(urn, "DNCPostMessage", "{}"))["Status"]);
            int Beats() => Device(urn)["Events"].Count(e => (string)e["Properties"]["Type"] == "HeartbeatMessage");
            var before = Beats();
            Thread.Sleep(3000);
            // At 1000 ms over 3 s, one loop sends about 3 beats. Three surviving loops would send
            // about 9, which the range 1 to 4 rejects.
            Assert.InRange(Beats() - before, 1, 4);

            // After Close, a new Connect starts loops that receive again.
            await client.Close();
            Assert.True(await client.Connect(urn, key));
            var reregistered = new TaskCompletionSource<bool>();
            await client.AddMessageCallback<ReregisterMessage>(m => reregistered.TrySetResult(true));
            await services.Cloud.PostAsync($"/admin/devices/{urn}/messages", Services.Json(@"{""Type"":""ReregisterMessage""}"));
            // Waits up to 15 s for the message, so a Connect after Close that started no receive
            // loop fails here rather than hanging.
            Assert.Same(reregistered.Task, await Task.WhenAny(reregistered.Task, Task.Delay(15000)));
            await client.Close();
        }

        [Fact]
        public async Task SendDeliversAnEventWithTypeAndUrn()
        {
            using var client = await Connected("urn:test:send");
            // The collection initializer adds "x" to Active.
            await client.Send(new HeartbeatStatusMessage { Active = { "x" } });
            // Single() works because this URN is used only here, so its only event is the one just
            // sent.
            var sent = (JObject)Device("urn:test:send")["Events"].Single();
            Assert.Equal("HeartbeatStatusMessage", (string)sent["Properties"]["Type"]);
            Assert.Equal("urn:test:send", (string)sent["Properties"]["URN"]);
            Assert.Equal("x", (string)JObject.Parse((string)sent["Body"])["Active"][0]);
            await client.Close();
        }

        [Fact]
        public async Task HeartbeatsFollowTheTwinAndIntervalZeroStopsThem()
        {
            var urn = "urn:test:heartbeat";
            using var client = await Connected(urn);
            await services.Cloud.PutAsync($"/admin/devices/{urn}/twin", Services.Json(@"{""heartbeatConfig"":{""enabled"":true,""interval"":100}}"));
            await client.FetchProperties();
            Assert.True(client.HeartbeatEnabled);
            Assert.Equal(100, client.HeartbeatInterval);
            await client.StartHeatbeating();
            int Beats() => Device(urn)["Events"].Count(e => (string)e["Properties"]["Type"] == "HeartbeatMessage");
            // Waits until at least three beats at the 100 ms interval have arrived.
            Services.Until(() => Beats() >= 3, 10);

            // A twin update alone stops heartbeats, and starts them again.
            await services.Cloud.PutAsync($"/admin/devices/{urn}/twin", Services.Json(@"{""heartbeatConfig"":{""enabled"":false,""interval"":100}}"));
            Services.Until(() => !client.HeartbeatEnabled, 15);
            // The 500 ms pause lets a beat already under way land before the baseline is taken.
            // The count must then stay unchanged for a full second.
            Thread.Sleep(500);
            var stopped = Beats();
            Thread.Sleep(1000);
            Assert.Equal(stopped, Beats());

            await services.Cloud.PutAsync($"/admin/devices/{urn}/twin", Services.Json(@"{""heartbeatConfig"":{""enabled"":true,""interval"":0}}"));
            // With interval 0, at least one new beat must arrive, and after that the count must
            // stay flat for a second.
            Services.Until(() => Beats() > stopped, 15);
            Thread.Sleep(500);
            stopped = Beats();
            Thread.Sleep(1000);
            Assert.Equal(stopped, Beats());
            await client.Close();
        }

        [Fact]
        public async Task DirectMethodsReachTypedCallbacksWithTheirErrorCodes()
        {
            var urn = "urn:test:invoke";
            using var client = await Connected(urn);
            Assert.True(await client.AddInvokeCallback<DNCPostMessage>(m => ("got " + m.Payload, 200)));
            // A second callback for the same type is refused, and the first stays in place, as the
            // "got hi" reply shows.
            Assert.False(await client.AddInvokeCallback<DNCPostMessage>(m => ("second", 200)));
            Assert.True(await client.AddInvokeCallback<DNCActivateMessage>(m => throw new InvalidOperationException()));
            Assert.True(await client.AddInvokeCallback<HeartbeatMessage>(m => ("never", 200)));

            var reply = await Invoke(urn, "DNCPostMessage", @"{""Payload"":""hi""}");
            Assert.Equal((200, "got hi"), ((int)reply["Status"], (string)reply["Payload"]));
            // A callback that throws is reported as 503.
            Assert.Equal(503, (int)(await Invoke(urn, "DNCActivateMessage", "{}"))["Status"]);
            // HeartbeatMessage answers 404 even though a callback was added for it.
            Assert.Equal(404, (int)(await Invoke(urn, "HeartbeatMessage", "{}"))["Status"]);
            Assert.True(client.DeleteInvokeCallback("DNCPostMessage"));
            // After deletion the method answers 404.
            Assert.Equal(404, (int)(await Invoke(urn, "DNCPostMessage", "{}"))["Status"]);
            await client.Close();
        }

        [Fact]
        public async Task CloudMessagesReachTypedCallbacksUntilDeleted()
        {
            var urn = "urn:test:messages";
            using var client = await Connected(urn);
            var status = new TaskCompletionSource<HeartbeatStatusMessage>();
            var reregistered = new TaskCompletionSource<bool>();
            await client.AddMessageCallback<HeartbeatStatusMessage>(m => status.TrySetResult(m));
            await client.AddMessageCallback<ReregisterMessage>(m => reregistered.TrySetResult(true));
            await services.Cloud.PostAsync($"/admin/devices/{urn}/messages", Services.Json(@"{""Type"":""HeartbeatStatusMessage"",""Active"":[""a""],""InActive"":[""b""]}"));
            await services.Cloud.PostAsync($"/admin/devices/{urn}/messages", Services.Json(@"{""Type"":""ReregisterMessage""}"));
            Assert.Same(status.Task, await Task.WhenAny(status.Task, Task.Delay(15000)));
            Assert.Equal(("a", "b"), (status.Task.Result.Active.Single(), status.Task.Result.InActive.Single()));
            Assert.Same(reregistered.Task, await Task.WhenAny(reregistered.Task, Task.Delay(15000)));
            Assert.True(client.DeleteMessageeCallback("ReregisterMessage"));
            // Deleting a message callback a second time returns false.
            Assert.False(client.DeleteMessageeCallback("ReregisterMessage"));
            await client.Close();
        }

        [Fact]
        public async Task PushReachesTheDeviceAndReturnsItsReply()
        {
            var urn = "urn:test:push";
            using var client = await Connected(urn);
            await client.AddInvokeCallback<DNCPostMessage>(m => ($"{m.Path}|{m.Payload}|{m.MimeType}|{m.AccountId}", 200));
            var push = new PushClient(Log);
            push.SetAuth(7, RemoteKey);
            var reply = JObject.Parse(await push.Push(urn, "/p", "body", "text/plain"));
            // The reply carries the device id, and the payload shows that the path, body, MIME
            // type and account 7 all reached the callback.
            Assert.Equal((200, urn, "/p|body|text/plain|7"), ((int)reply["Status"], (string)reply["DeviceId"], (string)reply["Payload"]));
            push.SetAuth(7, Guid.NewGuid());
            // A push with a key that is not the account's returns null.
            Assert.Null(await push.Push(urn, "/p", "body", "text/plain"));
            await client.Close();
        }

        [Fact]
        public async Task TimeoutHandlerTurnsItsTimeoutIntoTimeoutExceptionButNotACallersCancel()
        {
            var silent = new TcpListener(IPAddress.Loopback, 0);
            silent.Start();
            var accepted = new List<TcpClient>();
            // Holding on to every accepted connection keeps the requests open with no reply, so
            // only a timeout or a cancellation can end them.
            _ = Task.Run(async () => { while (true) accepted.Add(await silent.AcceptTcpClientAsync()); });
            var uri = $"http://127.0.0.1:{((IPEndPoint)silent.LocalEndpoint).Port}/";
            var http = new HttpClient(new TimeoutHandler { DefaultTimeout = TimeSpan.FromMilliseconds(300), InnerHandler = new HttpClientHandler() });
            // With no answer, the handler's 300 ms default timeout surfaces as TimeoutException.
            await Assert.ThrowsAsync<TimeoutException>(() => http.GetAsync(uri));
            using var cancel = new CancellationTokenSource(100);
            // The caller's token fires at 100 ms, before the 300 ms timeout, and must come through
            // as a cancellation rather than as a TimeoutException.
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => http.GetAsync(uri, cancel.Token));
            silent.Stop();
        }
    }
}
