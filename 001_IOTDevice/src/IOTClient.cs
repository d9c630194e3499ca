/*
 * Keeps one device connection to Azure IoT Hub over MQTT and routes traffic in both directions.
 * Connect builds a new DeviceClient under a semaphore and cancels the previous cts. It then starts
 * a background receive loop on the new token; heartbeats run on a second token linked to that one.
 * Incoming cloud messages are matched by their JSON "Type" field, and direct method calls by
 * method name, against callbacks keyed by the Name of their payload type; only a fixed set of
 * types is dispatched. Send and the heartbeat loop push JSON events upward, and twin desired
 * properties switch heartbeats on or off and set their interval.
 */
using System;
using System.Collections.Concurrent;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using log4net;
using Microsoft.Azure.Devices.Client;
using Microsoft.Azure.Devices.Client.Exceptions;
using Microsoft.Azure.Devices.Shared;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace IOTDevice
{
    public class IOTClient : IDisposable
    {
        /// <summary>
        /// Carries the connected flag raised by OnStatusChanged, which is true only when the SDK
        /// reports ConnectionStatus.Connected.
        /// </summary>
        public class StatusChangedEventArgs : EventArgs
        {
            public bool IsConnected { get; set; }
        }

        /// <summary>
        /// Handler for a direct method: it receives the deserialized payload and returns the
        /// response body text and the numeric status sent back to the hub.
        /// </summary>
        public delegate (string result, int status) InvokeCallback<T>(T payload);

        /// <summary>
        /// Handler for a cloud-to-device message; the message is completed after it returns.
        /// </summary>
        public delegate void MessageCallback<T>(T payload);

        public event EventHandler<StatusChangedEventArgs> OnStatusChanged;

        private DeviceClient deviceClient;

        private string DeviceId { get; set; }

        /// <summary>
        /// Keyed by the payload type's Name, so a callback for DNCPostMessage is stored under
        /// "DNCPostMessage". Values are stored as object and cast back to InvokeCallback&lt;T&gt;
        /// in InvokeCallbackCheck.
        /// </summary>
        private readonly ConcurrentDictionary<string, object> invokeCallbacks = new ConcurrentDictionary<string, object>();
        /// <summary>
        /// Same keying as invokeCallbacks, matched against the "Type" field of each incoming
        /// message.
        /// </summary>
        private readonly ConcurrentDictionary<string, object> messageCallbacks = new ConcurrentDictionary<string, object>();

        private readonly TransportType transportType = TransportType.Mqtt;
        /// <summary>
        /// One source shared by the receive and heartbeat loops; each Connect cancels the last one
        /// and starts its loops on a new one.
        /// </summary>
        private CancellationTokenSource cts = new CancellationTokenSource();
        /// <summary>
        /// Linked to cts; StartHeatbeating replaces it and a twin update that disables heartbeats
        /// cancels it.
        /// </summary>
        private CancellationTokenSource heartbeatCts = new CancellationTokenSource();
       
        /// <summary>
        /// Passed to Task.Delay as milliseconds, so the default 900 waits 0.9 seconds between
        /// heartbeats; twin updates overwrite it.
        /// </summary>
        public int HeartbeatInterval { get; internal set; } = 900;
        public bool Running { get; internal set; }

        public bool Connecting { get; internal set; }
        public bool HeartbeatEnabled { get; internal set; }

        /// <summary>
        /// Has a count of one, so only one Connect runs at a time; a second caller waits until the
        /// first releases it in finally.
        /// </summary>
        private readonly SemaphoreSlim connectSemaphore = new SemaphoreSlim(1);
        private readonly ILog Log;

        private string CreateConnectionString(string deviceId, string key)
        {
            return $"HostName=iot-hub.example;DeviceId={deviceId};SharedAccessKey={key}";
        }

        public IOTClient(ILog log)
        {
            Log = log;

            // Registered per instance on a process-wide event, so it also sees unobserved
            // exceptions from other code. Matching ones are marked observed and logged as
            // warnings; others are left as they are.
            TaskScheduler.UnobservedTaskException += (sender, ex) =>
            {
                if (ex.Exception.Message.Contains("ClosedChannelException") ||
                    ex.Exception.Message.Contains("SocketException") ||
                    ex.Exception.Message.Contains("Connection reset by peer") ||
                    ex.Exception.Message.Contains("$cbs"))
                {
                    ex.SetObserved();
                    Log.Warn("Unhandled IOT Exception", ex.Exception);
                }

                // Checks the inner exception as well, so one exception can be observed and logged
                // twice if both checks match.
                if (ex.Exception.InnerException != null && ex.Exception.InnerException.Message.Contains("$cbs"))
                {
                    ex.SetObserved();
                    Log.Warn("Unhandled IOT Exception", ex.Exception.InnerException);
                }
            };
        }

        /// <summary>
        /// Returns true once the client is open and the receive loop has started; every exception
        /// is caught and reported as false with Running left false.
        /// </summary>
        public async Task<bool> Connect(string deviceId, string key)
        {
            try
            {
                await connectSemaphore.WaitAsync();
                Connecting = true;
                Log.Debug("IOT: Connecting");
                DeviceId = deviceId;
                // Cancelling before replacing stops the previous receive and heartbeat loops,
                // since both watch tokens from this source.
                cts.Cancel();
                cts = new CancellationTokenSource();

                var connectionString = CreateConnectionString(deviceId, key);

                // Passing null transport settings lets the SDK build defaults for the chosen MQTT
                // transport. The previous client is released first.
                deviceClient?.Dispose();
                deviceClient = DeviceClient.CreateFromConnectionString(connectionString, transportType, null);
                deviceClient.SetConnectionStatusChangesHandler(OnConnectionStatusChanged);

                await deviceClient.OpenAsync();

                // Subscribes to twin updates; the client is passed as user context, but
                // OnDesiredPropertyChanged does not read it.
                await deviceClient.SetDesiredPropertyUpdateCallbackAsync(OnDesiredPropertyChanged, deviceClient);

                // On first connect HeartbeatEnabled is still false unless FetchProperties ran
                // earlier, so heartbeats start only on a later Connect, an explicit
                // StartHeatbeating or a twin update that enables them.
                if (HeartbeatEnabled)
                {
                    await StartHeatbeating();
                }

                // The token is captured before Task.Run, so the loop keeps watching this
                // connection's source even after a later Connect swaps cts.
                var token = cts.Token;
                _ = Task.Run(async () =>
                {
                    await ReceiveMessages(token);
                });

                // Set only after the loops start; OnDesiredPropertyChanged starts or stops
                // heartbeats only while this is true.
                Running = true;
                Log.Debug("IOT: Connected");
                return true;
            }
            catch (IotHubCommunicationException ex)
            {
                // Returns false rather than throwing; the client built above is kept, and released
                // by the next Connect or Dispose.
                Running = false;
                var socketEx = ex.InnerException as SocketException;

                // Only DNS failures get a specific warning; other communication errors return
                // false without logging.
                if (socketEx != null && socketEx.Message.Contains("No such host is known"))
                {
                    Log.Warn("IOT: DNS unavailable, no such host is known");
                }
                return false;
            }
            catch (UnauthorizedAccessException)
            {
                Running = false;
                Log.Error("IOT: Unauthorized, invalid deviceId or key");
                return false;
            }
            catch (Exception ex)
            {
                Running = false;
                Log.Error("IOT: Cannot connect", ex);
                return false;
            }
            finally
            {
                // finally runs on success and failure alike, so Connecting is cleared and the
                // semaphore released.
                Connecting = false;
                connectSemaphore.Release();
            }
        }

        /// <summary>
        /// Called by the SDK on each status change; it mirrors the status into IsConnected and
        /// raises OnStatusChanged with the same value.
        /// </summary>
        public async void OnConnectionStatusChanged(ConnectionStatus status, ConnectionStatusChangeReason reason)
        {
            Log.Info($"IOT: Status {status} - {reason}");

            IsConnected = status == ConnectionStatus.Connected;

            OnStatusChanged?.Invoke(this, new StatusChangedEventArgs
            {
                IsConnected = IsConnected
            });
        }

        /// <summary>
        /// Expects desired properties shaped like {"heartbeatConfig": {"enabled": true, "interval":
        /// 900}}, with the values converted from dynamic. Any exception, such as from a missing key
        /// or a value of the wrong type, is swallowed by the empty catch, even after
        /// HeartbeatEnabled has changed.
        /// </summary>
        private async Task OnDesiredPropertyChanged(TwinCollection desiredProperties, object userContext)
        {
            try
            {
                var setting = desiredProperties["heartbeatConfig"];
                // Keeps the old flag so that only a real change starts or stops the loop. For
                // example, true to true only updates the interval, which a running loop reads at
                // its next delay.
                var enabled = HeartbeatEnabled;
                HeartbeatEnabled = setting["enabled"];
                HeartbeatInterval = setting["interval"];

                Log.Debug($"Heartbeat: {HeartbeatEnabled}, {HeartbeatInterval}");
                // While connected, switching heartbeats on or off starts or stops their loop.
                if (Running && HeartbeatEnabled != enabled)
                {
                    // Cancelling heartbeatCts stops only the heartbeat loop; the receive loop
                    // keeps running on cts.
                    if (HeartbeatEnabled) await StartHeatbeating(); else heartbeatCts.Cancel();
                }
            }
            catch { }
        }

        /// <summary>
        /// Reads the full twin and applies its desired part as if it were an update. This needs an
        /// open client, and because Running is then true, enabling heartbeats here starts the loop
        /// at once.
        /// </summary>
        public async Task FetchProperties()
        {
            var currentTwinProperties = await deviceClient.GetTwinAsync();

            await OnDesiredPropertyChanged(currentTwinProperties.Properties.Desired, deviceClient);
        }

        public bool IsConnected { get; private set; }

        /// <summary>
        /// Cancels the previous heartbeat loop, then links a new source to the current cts, so
        /// Disconnect, Close or a new Connect also stop the new loop.
        /// </summary>
        public async Task StartHeatbeating()
        {
            heartbeatCts.Cancel();
            heartbeatCts = CancellationTokenSource.CreateLinkedTokenSource(cts.Token);
            var token = heartbeatCts.Token;
            _ = Task.Run(async () =>
            {
                await SendHeartbeat(token);
            });
        }

        /// <summary>
        /// Stops the loops through cts before closing the client; Running is cleared only if
        /// CloseAsync completes without throwing.
        /// </summary>
        public async Task Disconnect()
        {
            cts.Cancel();
            await deviceClient.CloseAsync();

            Running = false;
        }

        /// <summary>
        /// Sets the SDK handler under the type's Name before recording the callback. TryAdd returns
        /// false when the name is already present, and the earlier callback stays in use.
        /// </summary>
        public async Task<bool> AddInvokeCallback<T>(InvokeCallback<T> callback)
        {
            var method = typeof(T).Name;
            await deviceClient.SetMethodHandlerAsync(method, ReceiveInvoke, null);

            return invokeCallbacks.TryAdd(method, callback);
        }

        /// <summary>
        /// Only records the callback, which ReceiveMessages reaches later; returns false if a
        /// callback for the same type name already exists.
        /// </summary>
        public async Task<bool> AddMessageCallback<T>(MessageCallback<T> callback)
        {
            var method = typeof(T).Name;
            return messageCallbacks.TryAdd(method, callback);
        }

        public bool DeleteMessageeCallback(string method)
        {
            return messageCallbacks.TryRemove(method, out object _);
        }

        /// <summary>
        /// Removes the callback only; the SDK handler stays set, so later calls to that method get
        /// 404 "Method not found".
        /// </summary>
        public bool DeleteInvokeCallback(string method)
        {
            return invokeCallbacks.TryRemove(method, out object _);
        }

        /// <summary>
        /// Like Disconnect, but it leaves Running unchanged.
        /// </summary>
        public async Task Close()
        {
            cts.Cancel();
            await deviceClient.CloseAsync();
        }

        public void Dispose()
        {
            cts.Cancel();
            deviceClient?.Dispose();
        }

        /// <summary>
        /// Answers a direct method call by trying its UTF-8 body against each supported DNC type in
        /// turn. A registered name outside those four types gets 404 "Unsupported type", and an
        /// unregistered one gets 404 "Method not found". Any exception, including a JSON error or a
        /// failing callback, gets 503 "Error".
        /// </summary>
        private Task<MethodResponse> ReceiveInvoke(MethodRequest methodRequest, object userContext)
        {
            MethodResponse result;
            try
            {
                if (invokeCallbacks.TryGetValue(methodRequest.Name, out object callback))
                {
                    var data = Encoding.UTF8.GetString(methodRequest.Data);
                    // Short-circuits on the first match; each failed check sets res to "" and
                    // status to 0, so they hold real values only after a match.
                    if (!InvokeCallbackCheck<IOTModels.Message.DNC.DNCPostMessage>(methodRequest.Name, callback, data, out string res, out int status) &&
                        !InvokeCallbackCheck<IOTModels.Message.DNC.DNCActivateMessage>(methodRequest.Name, callback, data, out res, out status) &&
                        !InvokeCallbackCheck<IOTModels.Message.DNC.DNCResponseMessage>(methodRequest.Name, callback, data, out res, out status) &&
                        !InvokeCallbackCheck<IOTModels.Message.DNC.DNCUpdateMessage>(methodRequest.Name, callback, data, out res, out status)
                        )
                    {
                        Log.Error($"Received unsupported message {methodRequest.Name}");

                        res = "Unsupported type";
                        status = 404;
                    }

                    result = new MethodResponse(Encoding.UTF8.GetBytes(res), status);
                }
                else
                {
                    result = new MethodResponse(Encoding.UTF8.GetBytes("Method not found"), 404);
                }
            }
            catch (Exception ex)
            {
                Log.Error("ReceiveInvoke Error", ex);
                result = new MethodResponse(Encoding.UTF8.GetBytes("Error"), 503);
            }

            return Task.FromResult(result);
        }

        private async Task ReceiveMessages(CancellationToken ct)
        {
            while (!ct.IsCancellationRequested)
            {
                try
                {
                    // A null result just loops again without completing anything.
                    var message = await deviceClient.ReceiveAsync(ct);
                    if (message == null)
                    {
                        continue;
                    }

                    var payload = Encoding.UTF8.GetString(message.GetBytes());

                    // The payload must be a JSON object. A missing "Type" yields null, which makes
                    // TryGetValue throw; the general catch logs it and the message is not
                    // completed.
                    var jobj = JObject.Parse(payload);
                    var type = jobj.Value<string>("Type");

                    // Messages whose type has no registered callback are still completed below, so
                    // they are dropped.
                    if (messageCallbacks.TryGetValue(type, out object callback))
                    {
                        if (!MessageCallbackCheck<IOTModels.Message.HeartbeatStatusMessage>(type, callback, payload) &&
                            !MessageCallbackCheck<IOTModels.Message.ReregisterMessage>(type, callback, payload))
                        {
                            Log.Error($"Received unsupported message {type}");
                        }
                    }

                    // Completing tells the hub the message is handled; this is skipped when
                    // parsing or a callback throws.
                    await deviceClient.CompleteAsync(message, ct);
                }
                catch (SocketException)
                {
                    Log.Debug("Connection reset");
                }
                catch (Exception ex)
                {
                    Log.Error(ex);
                }
            }
        }

        /// <summary>
        /// Returns false without touching the callback when the name differs, which lets callers
        /// chain checks. On a match it deserializes into T and invokes the callback cast back from
        /// object.
        /// </summary>
        private bool MessageCallbackCheck<T>(string type, object callback, string payload)
        {
            if (type == typeof(T).Name)
            {
                var cb = callback as MessageCallback<T>;
                T msg = JsonConvert.DeserializeObject<T>(payload);
                cb.Invoke(msg);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Same matching as MessageCallbackCheck, with the callback's body and status passed out;
        /// the out values are "" and 0 when the name does not match.
        /// </summary>
        private bool InvokeCallbackCheck<T>(string type, object callback, string payload, out string result, out int status)
        {
            if (type == typeof(T).Name)
            {
                var cb = callback as InvokeCallback<T>;
                T msg = JsonConvert.DeserializeObject<T>(payload);
                (result, status) = cb.Invoke(msg);
                return true;
            }
            result = "";
            status = 0;
            return false;
        }

        /// <summary>
        /// Serializes the message by its runtime type and adds Type and URN application properties.
        /// It sends the result as a UTF-8 JSON event; errors are logged but not rethrown, so
        /// callers do not learn that a send failed.
        /// </summary>
        public async Task Send(IOTModels.Message.IOTMessage msg)
        {
            try
            {
                string dataBuffer = JsonConvert.SerializeObject(msg);

                var data = new Message(Encoding.UTF8.GetBytes(dataBuffer))
                {
                    ContentType = "application/json",
                    ContentEncoding = "utf-8"
                };
                data.Properties.Add("Type", msg.Type);
                // URN is the device id from the last Connect.
                data.Properties.Add("URN", DeviceId);

                await deviceClient.SendEventAsync(data);
            }
            catch (Exception ex)
            {
                Log.Error("Error sending event", ex);
            }
        }

        /// <summary>
        /// Shared by every heartbeat loop and never reset, so heartbeats are numbered 0, 1, 2 and
        /// onward across reconnects.
        /// </summary>
        ulong sequenceNumber;

        /// <summary>
        /// Sends one heartbeat and then waits HeartbeatInterval milliseconds; cancellation during
        /// the wait ends the loop.
        /// </summary>
        private async Task SendHeartbeat(CancellationToken ct)
        {
            while (!ct.IsCancellationRequested)
            {
                try
                {
                    await Send(new IOTModels.Message.HeartbeatMessage()
                    {
                        SequenceNumber = sequenceNumber++
                    });

                    try
                    {
                        await Task.Delay(HeartbeatInterval, ct);

                        // Read after the wait, so an interval of 0 sends a single heartbeat and
                        // stops. A twin update that sets 0 ends the loop once the current wait is
                        // over.
                        if (HeartbeatInterval == 0)
                        {
                            break;
                        }
                    }
                    catch (TaskCanceledException)
                    {
                        break;
                    }
                }
                catch (Exception ex)
                {
                    Log.Error("Error sending heartbeat", ex);
                }
            }
        }
    }
}
