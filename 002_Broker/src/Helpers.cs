/*
 * Converts broker objects into RPC message types, converts RPC requests into DNC and IOT model
 * objects, and lists the machine's usable IPv4 addresses. The conversions are extension methods. A
 * notification is converted by calling the per-item overloads below for each of its commands and
 * inputs. Identifier strings in incoming requests are parsed back into Guids, while outgoing
 * Guids, dates and other non-string values are sent as strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using DNC;
using IOTModels.Message.DNC;

namespace Broker
{
    public static class Helpers
    {
        public static IEnumerable<IPAddress> GetLocalIPs()
        {
            var ips = new List<IPAddress>();
            var serverInterfaces = NetworkInterface.GetAllNetworkInterfaces();

            foreach (var item in serverInterfaces)
            {
                var props = item.GetIPProperties();

                var unicastAddresses = props.UnicastAddresses;
                foreach (var ua in unicastAddresses)
                {
                    var ip = ua.Address;
                    // The 169.254 check is a prefix match on the dotted text, which is only
                    // meaningful because the family check has already limited the address to IPv4.
                    if (ip.AddressFamily == AddressFamily.InterNetwork &&
                        ip.ToString().StartsWith("169.254") == false &&
                        !IPAddress.IsLoopback(ip))
                    {
                        ips.Add(ip);
                    }
                }
            }

            // Distinct removes an address that more than one interface reports, and it is
            // evaluated lazily when the caller enumerates the result.
            return ips.Distinct();
        }

        /// <summary>
        /// The ip and isRemote values do not come from the source notification; the caller supplies
        /// them. Instance is sent in its string form.
        /// </summary>
        public static Notification ToRPCInterface(this DNC.Notification noti, string ip, bool isRemote)
        {
            // Both Select calls are lazy and only run when the collection initializers below add
            // their results.
            var commands = noti.Commands.Select(c => c.ToRPCInterface());
            var inputs = noti.Inputs.Select(i => i.ToRPCInterface());

            return new Notification()
            {
                Instance = noti.Instance.ToString(),
                Priority = noti.Priority,
                Commands = { commands },
                Inputs = { inputs },
                ServerIp = ip,
                IsRemote = isRemote
            };
        }

        public static Input ToRPCInterface(this DNC.Response input)
        {
            return new Input()
            {
                Action = input.Action,
                Description = input.Description,
                Id = input.Id
            };
        }

        /// <summary>
        /// CommandType is always copied to the outer message. After that, at most one typed
        /// sub-message is filled, chosen by the first runtime type that matches. A subtype that
        /// matches none of the branches leaves only CommandType set.
        /// </summary>
        public static Command ToRPCInterface(this DNC.Command dncCommand)
        {
            var command = new Command()
            {
                CommandType = dncCommand.CommandType,
            };

            // The type tests run in order, so a subclass of one of these types has to be tested
            // before its base type.
            if (dncCommand is DNC.TextCommand text)
            {
                command.TextCommand = new TextCommand()
                {
                    CommandType = text.CommandType,
                    Body = text.Body,
                    Title = text.Title,
                    Color = text.Color,
                    Prompt = text.Prompt
                };
            }
            else if (dncCommand is DNC.ImageCommand image)
            {
                command.ImageCommand = new ImageCommand()
                {
                    CommandType = image.CommandType,
                    Uri = image.ImageUri,
                    MimeType = image.MimeType ?? "",
                    Index = image.Index
                };
            }
            else if (dncCommand is DNC.DoneCommand done)
            {
                command.DoneCommand = new DoneCommand()
                {
                    CommandType = done.CommandType,
                    Notification = done.Notification
                };
            }
            else if (dncCommand is DNC.StoredAudioCommand storedAudio)
            {
                command.StoredAudioCommand = new StoredAudioCommand()
                {
                    CommandType = storedAudio.CommandType,
                    Uri = storedAudio.Uri,
                    MimeType = storedAudio.MimeType,
                    Index = storedAudio.Index
                };
            }
            else if (dncCommand is DNC.StartAudioCommand startAudio)
            {
                command.StartAudioCommand = new StartAudioCommand()
                {
                    CommandType = startAudio.CommandType,
                    Address = startAudio.Address,
                    Port = startAudio.Port,
                    IsMulticast = startAudio.IsMulticast,
                    ClientPort = startAudio.ClientPort
                };
            }
            else if (dncCommand is DNC.StopAudioCommand)
            {
                command.StopAudioCommand = new StopAudioCommand();
            }
            else if (dncCommand is DNC.ClearDisplayCommand)
            {
                command.ClearDisplayCommand = new ClearDisplayCommand();
            }

            return command;
        }

        /// <summary>
        /// Guid and DateTime values are sent as strings, and DateTime.ToString uses the current
        /// culture's format. A LastRegistration that was never updated sends the text of
        /// DateTime.MinValue.
        /// </summary>
        public static Server ToRPCInterface(this Settings serverSettings)
        {
            return new Server()
            {
                Id = serverSettings.Id.ToString(),
                Manual = serverSettings.Manual,
                EnforceProvisioning = serverSettings.EnforceProvisioning,
                ListenPort = serverSettings.ListenPort,
                HeartbeatInterval = serverSettings.HeartbeatInterval,
                PriorityThreshold = serverSettings.PriorityThreshold,
                Ip = serverSettings.Ip,
                LastRegistration = serverSettings.LastRegistration.ToString(),
                EmergencyTrigger = serverSettings.EmergencyTrigger.ToString()
            };
        }

        public static Trigger ToRPCInterface(this DNC.Trigger trigger)
        {
            return new Trigger()
            {
                ID = trigger.ID.ToString(),
                Name = trigger.Name,
                AllSites = trigger.AllSites,
                Site = trigger.SiteName ?? "",
                Icon = trigger.Icon.ToString(),
                IconUri = trigger.IconUri,
                AllowText = trigger.AllowUserToAddText,
                IsEmergency = trigger.IsEmergency,
                RequiresSecurityCode = trigger.RequiresSecurityCode
            };
        }

        /// <summary>
        /// Guid.Parse throws FormatException for a malformed TriggerID and ArgumentNullException
        /// for a null one, so a bad request fails here before any model is built.
        /// </summary>
        public static Activation ToDNCModel(this ActivateRequest request)
        {
            return new Activation()
            {
                TriggerID = Guid.Parse(request.TriggerID),
                Title = request.Title,
                Body = request.Body,
                SecurityCode = request.SecurityCode,
                Token = request.Token
            };
        }

        /// <summary>
        /// Uses the same field mapping as ToDNCModel but produces the IOT message type, and it
        /// fails on bad input in the same way through Guid.Parse.
        /// </summary>
        public static DNCActivateMessage ToIOTModel(this ActivateRequest request)
        {
            return new DNCActivateMessage()
            {
                TriggerId = Guid.Parse(request.TriggerID),
                Title = request.Title,
                Body = request.Body,
                SecurityCode = request.SecurityCode,
                Token = request.Token
            };
        }

        public static DNCResponseMessage ToIOTModel(this RespondRequest request)
        {
            return new DNCResponseMessage()
            {
                InstanceId = Guid.Parse(request.InstanceId),
                Id = request.Id
            };
        }
    }
}
