// Stand-in for the device SDK's DeviceClient (no registry here serves the real package). It keeps
// only the members IOTClient calls and talks HTTPS to the hub stand-in in stubs/CloudServer:
// long polls carry direct methods, twin updates and cloud-to-device messages to the device.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Azure.Devices.Client.Exceptions;
using Microsoft.Azure.Devices.Shared;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Microsoft.Azure.Devices.Client
{
    /// <summary>
    /// Emulates a device connection to an IoT hub with plain HTTPS requests. OpenAsync posts /open,
    /// marks the client connected and starts a background long poll on GET /poll. The poll awaits
    /// the desired-property callback for each twin item in turn and starts a separate task for
    /// every other item; that task runs the method handler registered under the item's name and
    /// posts the reply to /methods/{Id}. Cloud-to-device messages come separately through
    /// ReceiveAsync and are acknowledged by lock token with CompleteAsync. CloseAsync and Dispose
    /// cancel the poll.
    /// </summary>
    public enum TransportType { Mqtt }

    public enum ConnectionStatus { Disconnected, Connected, Disconnected_Retrying, Disabled }

    public enum ConnectionStatusChangeReason { Connection_Ok, Communication_Error, Client_Close }

    public delegate void ConnectionStatusChangesHandler(ConnectionStatus status, ConnectionStatusChangeReason reason);

    public delegate Task DesiredPropertyUpdateCallback(TwinCollection desiredProperties, object userContext);

    public delegate Task<MethodResponse> MethodCallback(MethodRequest methodRequest, object userContext);

    public class ClientOptions { }

    public class MethodRequest
    {
        public MethodRequest(string name, byte[] data) { Name = name; Data = data; }
        public string Name { get; }
        public byte[] Data { get; }
    }

    public class MethodResponse
    {
        public MethodResponse(byte[] result, int status) { Result = result ?? throw new ArgumentNullException(nameof(result)); Status = status; }
        public byte[] Result { get; }
        public int Status { get; }
    }

    public class Message
    {
        private readonly byte[] body;
        public Message(byte[] byteArray) { body = byteArray; }
        public string ContentType { get; set; }
        public string ContentEncoding { get; set; }
        public IDictionary<string, string> Properties { get; } = new Dictionary<string, string>();
        public string LockToken { get; internal set; }
        public byte[] GetBytes() { return body; }
    }

    public class DeviceClient : IDisposable
    {
        private readonly HttpClient http = new HttpClient { Timeout = TimeSpan.FromSeconds(40) };
        private readonly string baseUri;
        private readonly ConcurrentDictionary<string, (MethodCallback callback, object context)> methods = new ConcurrentDictionary<string, (MethodCallback, object)>();
        private readonly CancellationTokenSource closing = new CancellationTokenSource();
        private ConnectionStatusChangesHandler statusHandler;
        private DesiredPropertyUpdateCallback desiredCallback;
        private object desiredContext;
        private ConnectionStatus status = ConnectionStatus.Disconnected;

        private DeviceClient(string hostName, string deviceId, string key)
        {
            baseUri = $"https://{hostName}/devices/{Uri.EscapeDataString(deviceId)}";
            http.DefaultRequestHeaders.Add("Authorization", "SharedAccessKey " + key);
        }

        /// <summary>
        /// The transport type and options are ignored in this stub, unlike the SDK, which uses them
        /// to pick the protocol and client settings.
        /// </summary>
        public static DeviceClient CreateFromConnectionString(string connectionString, TransportType transportType, ClientOptions options)
        {
            var parts = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var part in connectionString.Split(';', StringSplitOptions.RemoveEmptyEntries))
            {
                var at = part.IndexOf('=');
                if (at <= 0) throw new FormatException("Malformed connection string part: " + part);
                parts[part.Substring(0, at)] = part.Substring(at + 1);
            }
            if (!parts.TryGetValue("HostName", out var host) || !parts.TryGetValue("DeviceId", out var id) || !parts.TryGetValue("SharedAccessKey", out var key))
            {
                throw new ArgumentException("Connection string needs HostName, DeviceId and SharedAccessKey");
            }
            return new DeviceClient(host, id, key);
        }

        public void SetConnectionStatusChangesHandler(ConnectionStatusChangesHandler handler) { statusHandler = handler; }

        private void SetStatus(ConnectionStatus newStatus, ConnectionStatusChangeReason reason)
        {
            if (status == newStatus) return;
            status = newStatus;
            statusHandler?.Invoke(newStatus, reason);
        }

        private async Task<HttpResponseMessage> Call(HttpMethod method, string path, object body = null, CancellationToken ct = default)
        {
            var request = new HttpRequestMessage(method, baseUri + path);
            if (body != null)
            {
                request.Content = new StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json");
            }
            HttpResponseMessage response;
            try
            {
                response = await http.SendAsync(request, ct);
            }
            catch (HttpRequestException ex)
            {
                throw new IotHubCommunicationException("Hub unreachable", ex.InnerException ?? ex);
            }
            if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                throw new UnauthorizedAccessException("The hub refused the device key");
            }
            if (!response.IsSuccessStatusCode)
            {
                throw new IotHubCommunicationException($"Hub answered {(int)response.StatusCode}");
            }
            return response;
        }

        public async Task OpenAsync()
        {
            await Call(HttpMethod.Post, "/open");
            SetStatus(ConnectionStatus.Connected, ConnectionStatusChangeReason.Connection_Ok);
            _ = Task.Run(() => PollLoop(closing.Token));
        }

        /// <summary>Long-polls the hub for direct method calls and desired twin changes.</summary>
        private async Task PollLoop(CancellationToken ct)
        {
            while (!ct.IsCancellationRequested)
            {
                try
                {
                    var response = await Call(HttpMethod.Get, "/poll", null, ct);
                    SetStatus(ConnectionStatus.Connected, ConnectionStatusChangeReason.Connection_Ok);
                    foreach (JObject item in JArray.Parse(await response.Content.ReadAsStringAsync(ct)))
                    {
                        if ((string)item["Kind"] == "twin")
                        {
                            var callback = desiredCallback;
                            if (callback != null) await callback(new TwinCollection((JObject)item["Desired"]), desiredContext);
                        }
                        else
                        {
                            _ = Task.Run(() => Invoke(item, ct));
                        }
                    }
                }
                catch (Exception) when (ct.IsCancellationRequested)
                {
                    break;
                }
                catch (Exception)
                {
                    SetStatus(ConnectionStatus.Disconnected_Retrying, ConnectionStatusChangeReason.Communication_Error);
                    try { await Task.Delay(1000, ct); } catch (OperationCanceledException) { break; }
                }
            }
        }

        private async Task Invoke(JObject item, CancellationToken ct)
        {
            var name = (string)item["Name"];
            var request = new MethodRequest(name, Encoding.UTF8.GetBytes((string)item["Payload"] ?? ""));
            MethodResponse reply;
            if (methods.TryGetValue(name, out var handler))
            {
                reply = await handler.callback(request, handler.context);
            }
            else
            {
                reply = new MethodResponse(Encoding.UTF8.GetBytes("Method not registered"), 501);
            }
            try
            {
                await Call(HttpMethod.Post, "/methods/" + (string)item["Id"], new { reply.Status, Payload = Encoding.UTF8.GetString(reply.Result) }, ct);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// This stub only stores the callback and makes no hub request, unlike the SDK, which
        /// subscribes to desired-property patches through its transport.
        /// </summary>
        public Task SetDesiredPropertyUpdateCallbackAsync(DesiredPropertyUpdateCallback callback, object userContext)
        {
            desiredContext = userContext;
            desiredCallback = callback;
            return Task.CompletedTask;
        }

        /// <summary>
        /// A null handler is stored as is in this stub and would fail when the method is called,
        /// unlike the SDK, where null removes the handler.
        /// </summary>
        public Task SetMethodHandlerAsync(string methodName, MethodCallback methodHandler, object userContext)
        {
            methods[methodName] = (methodHandler, userContext);
            return Task.CompletedTask;
        }

        public async Task<Twin> GetTwinAsync()
        {
            var response = await Call(HttpMethod.Get, "/twin");
            return new Twin(new TwinCollection(JObject.Parse(await response.Content.ReadAsStringAsync())));
        }

        /// <summary>Returns the next cloud-to-device message, or null when none came during the hub's wait.</summary>
        public async Task<Message> ReceiveAsync(CancellationToken cancellationToken)
        {
            HttpResponseMessage response;
            try
            {
                response = await Call(HttpMethod.Get, "/messages", null, cancellationToken);
            }
            catch (IotHubCommunicationException)
            {
                await Task.Delay(1000, cancellationToken);
                throw;
            }
            if (response.StatusCode == HttpStatusCode.NoContent) return null;
            var json = JObject.Parse(await response.Content.ReadAsStringAsync(cancellationToken));
            return new Message(Encoding.UTF8.GetBytes((string)json["Body"])) { LockToken = (string)json["LockToken"] };
        }

        public async Task CompleteAsync(Message message, CancellationToken cancellationToken)
        {
            await Call(HttpMethod.Delete, "/messages/" + message.LockToken, null, cancellationToken);
        }

        public async Task SendEventAsync(Message message)
        {
            await Call(HttpMethod.Post, "/events", new { Properties = message.Properties, Body = Encoding.UTF8.GetString(message.GetBytes()) });
        }

        public async Task CloseAsync()
        {
            closing.Cancel();
            try
            {
                await Call(HttpMethod.Post, "/close");
            }
            finally
            {
                SetStatus(ConnectionStatus.Disabled, ConnectionStatusChangeReason.Client_Close);
            }
        }

        public void Dispose()
        {
            closing.Cancel();
            http.Dispose();
        }
    }
}

namespace Microsoft.Azure.Devices.Client.Exceptions
{
    public class IotHubCommunicationException : Exception
    {
        public IotHubCommunicationException(string message, Exception innerException = null) : base(message, innerException) { }
    }
}

namespace Microsoft.Azure.Devices.Shared
{
    public class TwinCollection
    {
        private readonly JObject json;
        public TwinCollection(JObject json) { this.json = json ?? new JObject(); }
        /// <summary>The JSON value under the name (a JObject for a nested section), null when absent.</summary>
        public dynamic this[string propertyName] => json[propertyName];
        public override string ToString() => json.ToString(Formatting.None);
    }

    public class TwinProperties
    {
        public TwinCollection Desired { get; set; }
    }

    public class Twin
    {
        /// <summary>
        /// This stub's twin carries only desired properties, unlike the SDK's Twin, which also has
        /// reported properties and device identity fields.
        /// </summary>
        public Twin(TwinCollection desired) { Properties = new TwinProperties { Desired = desired }; }
        public TwinProperties Properties { get; }
    }
}
