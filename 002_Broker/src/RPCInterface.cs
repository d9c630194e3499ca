/*
 * Serves the gRPC calls that desktop clients make to the broker, and hands most of them on to
 * Program. Unary calls such as Register, Heartbeat, Login, GetTriggers, Activate and Respond log
 * the request and turn Program's results into reply messages. Notifications and settings reach
 * clients over two long-lived server streams: QueueNotification and QueueSettings put items into a
 * BlockingCollection for each user, and GetNotification and GetSettings drain that collection to
 * the open stream. The stream dictionaries record each user's latest call, so an older call that
 * ends does not report the user as disconnected or drop the newer call's queue.
 */
using Google.Protobuf.Collections;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Broker
{
    class RPCInterface : Interface.InterfaceBase
    {
        /// <summary>Each user's latest open stream; only that one ends the user's connection.</summary>
        private readonly ConcurrentDictionary<string, Grpc.Core.ServerCallContext> NotificationStreams = new ConcurrentDictionary<string, Grpc.Core.ServerCallContext>();
        /// <summary>
        /// SettingsStreams plays the same role for GetSettings that NotificationStreams plays for
        /// GetNotification.
        /// </summary>
        private readonly ConcurrentDictionary<string, Grpc.Core.ServerCallContext> SettingsStreams = new ConcurrentDictionary<string, Grpc.Core.ServerCallContext>();
        /// <summary>
        /// Queues are keyed by username. Whichever runs first, the stream call or the queue method,
        /// creates the queue, and only the ending stream call removes it.
        /// </summary>
        private readonly ConcurrentDictionary<string, BlockingCollection<Notification>> NotificationQueues = new ConcurrentDictionary<string, BlockingCollection<Notification>>();
        private readonly ConcurrentDictionary<string, BlockingCollection<Settings>> SettingsQueues = new ConcurrentDictionary<string, BlockingCollection<Settings>>();

        /// <summary>
        /// The reply lists whatever Program.ClientRegistered returns, each item converted with
        /// Helpers.ToRPCInterface, along with the cloud connection state Program reports.
        /// </summary>
        public override Task<RegisterReply> Register(RegisterRequest request, Grpc.Core.ServerCallContext context)
        {
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". Requested by: " + request.Username 
                            + " for " + request.Version + ".");
            var client = new global::DNC.ClientRegistration(request.Username, request.Version);
            var servers = Program.ClientRegistered(client).Select(s => Helpers.ToRPCInterface(s));
            var reply = new RegisterReply
            {
                RegisteredServers = { servers },
                ConnectedToCloud = Program.IsConnectedToCloud()
            };
            return Task.FromResult(reply);
        }

        public override Task<HeartbeatReply> Heartbeat(HeartbeatRequest request, Grpc.Core.ServerCallContext context)
        {
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". Requested by: " + request.Username 
                            + " for " + request.Version + ".");
            // Heartbeat ignores the server list that registration returns and uses the call only
            // for its effect in Program.
            var client = new global::DNC.ClientRegistration(request.Username, request.Version);
            Program.ClientRegistered(client); // re-register to set the last seen time
            return Task.FromResult(new HeartbeatReply());
        }

        public override Task<EmptyReply> Clear(EmptyRequest request, Grpc.Core.ServerCallContext context)
        {
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method + ".");
            // just clear the lockscreen if enabled and clear called
            if (Lockscreen.Enabled)
            {
                Logger.Log.Debug("Clearing lockscreen");
                Lockscreen.Clear();
            }
            // The reply is the same whether or not the lockscreen was cleared.
            return Task.FromResult(new EmptyReply());
        }

        public override async Task<LoginReply> Login(LoginRequest request, Grpc.Core.ServerCallContext context)
        {
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". Requested by: " + request.Username + ".");
            var token = await Program.Login(request.User, request.Username, request.Password); //this could block triggered requests
            // A null or empty token counts as a failed login. Token falls back to an empty string
            // because protobuf string fields do not accept null.
            return new LoginReply
            {
                Success = !string.IsNullOrEmpty(token),
                Token = token ?? ""
            };
        }

        /// <summary>
        /// Streams queued notifications to one user until the call is cancelled. Waiting 500 ms per
        /// take lets the loop notice a disconnect. When the user's latest call ends, the user is
        /// reported disconnected and the queue is removed along with anything still in it.
        /// </summary>
        public override async Task GetNotification(NotificationRequest request, Grpc.Core.IServerStreamWriter<Notification> responseStream, Grpc.Core.ServerCallContext context)
        {
            string user = request.Username;
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". Requested by: " + request.Username + ".");
            // The user is reported connected before the queue exists. Assigning the context makes
            // this call the user's latest stream and replaces any earlier call's entry.
            Program.OnClientConnected(user, null);
            NotificationStreams[user] = context;
            try
            {
                // add the user to our queue lookup if they don't already exist
                if (!NotificationQueues.TryAdd(user, new BlockingCollection<Notification>()) && !NotificationQueues.ContainsKey(user))
                {
                    // Reached only when TryAdd fails and the key is also absent. An existing
                    // queue, such as one QueueNotification created first, is reused as it is.
                    Logger.Log.Warn("Failed to add new notification queue for " + user);
                    return;
                }
                // send anything from our queue until we exit or the request ends
                while (!context.CancellationToken.IsCancellationRequested)
                {
                    // TryTake throws OperationCanceledException once the call is cancelled. That
                    // exception, a failed write or a missing queue (KeyNotFoundException from the
                    // indexer) all leave the loop through the empty catch below.
                    if (NotificationQueues[user].TryTake(out var noti, 500, context.CancellationToken)) //blocking with periodic check that the client is still connected
                    {
                        Logger.Log.Info("Sending notification [" + noti?.Instance + "] to " + user);
                        // The notification has already been taken from the queue, so if this write
                        // fails it is not put back.
                        await responseStream.WriteAsync(noti);
                    }
                }
            }
            catch {}
            // A stream that the user's reconnect replaced leaves the newer one's queue alone.
            if (!NotificationStreams.TryRemove(new KeyValuePair<string, Grpc.Core.ServerCallContext>(user, context))) return;
            // Both stream methods report disconnection this way, so a user with both a
            // notification stream and a settings stream open is reported disconnected by each one
            // as it ends.
            Program.OnClientDisconnected(user);
            if (NotificationQueues.TryRemove(user, out _)) { Logger.Log.Debug($"Removed notification queue for {user}"); }
        }

        /// <summary>
        /// Returns true only when the converted notification entered the user's queue. A null or
        /// unconnected client, a failed queue lookup or any exception gives false. Because the
        /// queue is created here if needed, items queued before a GetNotification call opens wait
        /// until one starts.
        /// </summary>
        public bool QueueNotification(global::DNC.ClientRegistration client, global::DNC.Notification noti, string ip, bool isRemote)
        {
            bool queued = false;
            if (client != null && client.Connected)
            {
                // add the notificiation to the user's queue
                try
                {
                    if (!NotificationQueues.TryAdd(client.Username, new BlockingCollection<Notification>()) && !NotificationQueues.ContainsKey(client.Username))
                    {
                        Logger.Log.Warn($"Failed to add new queue for {client.Username}; not storing notification [{noti?.Instance}]");
                        return queued;
                    }
                    // Helpers.ToRPCInterface turns the DNC notification into the gRPC message and
                    // passes along the source ip and the remote flag.
                    if (NotificationQueues[client.Username].TryAdd(Helpers.ToRPCInterface(noti, ip, isRemote)))
                    {
                        queued = true;
                    }
                    else
                    {
                        Logger.Log.Warn($"Failed to add notification [{noti.Instance}] to {client.Username} queue");
                    }
                }
                catch (Exception e) 
                {
                    Logger.Log.Error($"Failed to add notification [{noti?.Instance}] to {client.Username} queue", e);
                }
            }
            else
            {
                Logger.Log.Warn($"{client?.Username} not connected; not storing notification [{noti?.Instance}]");
            }
            return queued;
        }

        /// <summary>
        /// Works like GetNotification, but streams Settings, converted to Server messages only when
        /// they are written. It also looks the queue up with TryGetValue on each pass instead of
        /// the indexer.
        /// </summary>
        public override async Task GetSettings(SettingsRequest request, Grpc.Core.IServerStreamWriter<Server> responseStream, Grpc.Core.ServerCallContext context)
        {
            string user = request.Username;
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". Requested by: " + request.Username + ".");
            Program.OnClientConnected(user, null);
            SettingsStreams[user] = context;
            try
            {
                // add the user to our queue lookup if they don't already exist
                if (!SettingsQueues.TryAdd(user, new BlockingCollection<Settings>()) && !SettingsQueues.ContainsKey(user))
                {
                    Logger.Log.Warn("Failed to add new settings queue for " + user);
                    return;
                }
                // send anything from our queue until we exit or the request ends
                while (!context.CancellationToken.IsCancellationRequested)
                {
                    if (SettingsQueues.TryGetValue(user, out var collection))
                    {
                        if (collection.TryTake(out var settings, 500, context.CancellationToken)) //blocking with periodic check that the client is still connected
                        {
                            Logger.Log.Info("Sending settings for " + settings?.Ip + " to " + user);
                            await responseStream.WriteAsync(Helpers.ToRPCInterface(settings)); 
                        }
                    }
                }
            }
            catch {}
            // Only the call still recorded as the user's latest settings stream gets past this
            // check to report disconnection and remove the queue.
            if (!SettingsStreams.TryRemove(new KeyValuePair<string, Grpc.Core.ServerCallContext>(user, context))) return;
            Program.OnClientDisconnected(user);
            if (SettingsQueues.TryRemove(user, out _)) { Logger.Log.Debug($"Removed settings queue for {user}"); }
        }

        /// <summary>
        /// Follows the same rules as QueueNotification: true only when the settings entered the
        /// user's queue, and false for a null or unconnected client or any failure. The Settings
        /// object is queued unchanged.
        /// </summary>
        public bool QueueSettings(global::DNC.ClientRegistration client, Settings server)
        {
            bool queued = false;
            if (client != null && client.Connected)
            {
                // add the settings to the user's queue
                try 
                {
                    if (!SettingsQueues.TryAdd(client.Username, new BlockingCollection<Settings>()) && !SettingsQueues.ContainsKey(client.Username))
                    {
                        Logger.Log.Warn($"Failed to add new queue for {client.Username}; not storing {server?.Ip} settings");
                        return queued;
                    }
                    if (SettingsQueues[client.Username].TryAdd(server))
                    {
                        queued = true;
                    }
                    else 
                    { 
                        Logger.Log.Warn($"Failed to add {server.Ip} settings to {client.Username} queue");
                    }
                }
                catch (Exception e) 
                {
                    Logger.Log.Error($"Failed to add {server?.Ip} settings to {client.Username} queue", e);
                }
            }
            else
            {
                Logger.Log.Warn($"{client?.Username} not connected; not storing {server?.Ip} settings");
            }
            return queued;
        }

        public override async Task<TriggerReply> GetTriggers(TriggerRequest request, Grpc.Core.ServerCallContext context)
        {
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". ");
            try
            {
                // request.Full and request.Token go straight to Program. If that throws, the catch
                // below logs it and an empty TriggerReply is returned instead of a failed call.
                var triggers = await Program.GetTriggers(request.Full, request.Token);
                return new TriggerReply() { Triggers = { triggers.Select(t => Helpers.ToRPCInterface(t)) } };
            }
            catch (Exception ex)
            {
                Logger.Log.Error("Error retrieving triggers", ex);
            }
            return new TriggerReply();
        }

        public override async Task<ActivationResult> Activate(ActivateRequest request, Grpc.Core.ServerCallContext context)
        {
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". ");
            try
            {
                return await Program.Activate(request);
            }
            catch (Exception ex)
            {
                Logger.Log.Error("Error activating", ex);
            }
            // An exception from Program.Activate becomes an ActivationResult with StatusType
            // "Error" that echoes the request's TriggerID.
            return new ActivationResult()
            {
                TriggerID = request?.TriggerID,
                StatusType = "Error",
                Status = "Internal server error"
            };
        }

        public override async Task<RespondResult> Respond(RespondRequest request, Grpc.Core.ServerCallContext context)
        {
            Logger.Log.Debug("Received request. Host: " + context.Host
                            + ". Peer: " + context.Peer
                            + ". Method: " + context.Method
                            + ". ");
            // Unlike Activate, nothing here catches an exception from Program.Respond, so it
            // reaches the gRPC framework and the client sees a failed call.
            var response = await Program.Respond(request);
            return new RespondResult()
            {
                Title = response.Title,
                Body = response.Body,
                Prompt = response.Prompt
            };
        }
    }
}
