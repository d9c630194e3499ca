using System;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Linq;

namespace Broker
{
    public static class DHCP
    {
        private static readonly int LocalPort = 68;
        private static readonly int ServerPort = 67;
        private static readonly IPAddress ServerAddress = IPAddress.Parse("255.255.255.255");

        //timer used by the desktop notifier to determine when to retry DHCP queries
        private static int FailedTries = 0;
        private static readonly int MaxRetries = 5;
        /// <summary>
        /// Index 0 is the 12 hour interval after a success; indexes 1 to 5 are the growing waits
        /// used after 1 to 5 consecutive failures, all in milliseconds.
        /// </summary>
        private static readonly List<int> Delays = new List<int>() { 43200 * 1000, 5 * 1000, 10 * 1000, 60 * 1000, 5 * 60 * 1000, 10 * 60 * 1000 }; //12h

        /// <summary>
        /// Get the amount of time to take between sent DHCP queries
        /// </summary>
        /// <returns></returns>
        public static int GetTimerDelay()
        {
            // if we have failed more than the number of max retries, 
            if (FailedTries > MaxRetries)
            {
                Logger.Log.Warn($"Reached maximum number of retries for DHCP query ({MaxRetries}); will try again later");
                FailedTries = 0;
            }
            // FailedTries stays between 0 and 5 here, which matches the six entries of Delays.
            return Delays[FailedTries];
        }

        /// <summary>
        /// Get a list of notification server ip addresses from the DHCP query across all local interfaces
        /// </summary>
        /// <returns></returns>
        public static List<string> GetServers()
        {
            // Addresses from every local interface are merged, so the same server can appear more
            // than once.
            var servers = new List<IPAddress>();
            // Set by any interface that sends its request and receives a reply, even if that reply
            // carries no server option.
            var queried = false;
            try
            {
                foreach (var address in Helpers.GetLocalIPs())
                {
                    servers.AddRange(QueryDHCP(address, ref queried));
                }
            }
            catch (Exception e)
            {
                Logger.Log.Warn("Exception while attempting to query DHCP. " + e?.Message);
            }
            finally
            {
                // One answering interface counts the whole round as a success and resets the
                // backoff; otherwise the next GetTimerDelay call returns a longer wait.
                if (queried) { FailedTries = 0; } else { FailedTries++; }
            }
            return servers.Select(s => s.ToString()).ToList();
        }

        /// <summary>
        /// Send a DHCP packet inform message from specific local interfaces
        /// </summary>
        /// <param name="LocalAddress">address of the local interface to use for DHCP query</param>
        /// <returns></returns>
        private static List<IPAddress> QueryDHCP(IPAddress LocalAddress, ref bool queried)
        {
            var response = new List<IPAddress>();
            // create a new socket for every query
            Socket socket = null;
            try
            {
                Logger.Log.Debug($"Querying DHCP from {LocalAddress}");
                // The ten second receive timeout turns a silent network into a logged warning
                // instead of a hang.
                socket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                {
                    EnableBroadcast = true,
                    ReceiveTimeout = 10 * 1000
                };
                // Binding the client port on this interface makes the reply come back through it;
                // a failed bind is logged and this interface is skipped.
                socket.Bind(new IPEndPoint(LocalAddress, LocalPort));

                //create a packet and send it
                var bytes = CreatePacket(LocalAddress).GetBytes();
                var destination = new IPEndPoint(ServerAddress, ServerPort);
                if (socket.SendTo(bytes, destination) == 0)
                {
                    Logger.Log.Warn("Socket did not send request");
                }
                else
                {
                    // wait for response
                    var receiveBytes = new byte[2048];
                    // Only the first datagram is read; it may come from any responder.
                    socket.Receive(receiveBytes);
                    var packet = DHCPPacket.Parse(receiveBytes);
                    var www = packet.options.FirstOrDefault(o => o.code == DHCPConstants.WWW_SERVER);
                    if (www != null)
                    {
                        // take four bytes at a time to parse the string addresses back
                        var addressBytes = new byte[4]; //4 bytes for an ip address 
                        // The option value is a list of IPv4 addresses, four bytes each, so 8
                        // bytes give two addresses. A length that is not a multiple of four throws
                        // on the trailing bytes, and the exception is caught below.
                        for (int i = 0; i < www.value.Length; i += 4)
                        {
                            addressBytes[0] = www.value[i];
                            addressBytes[1] = www.value[i + 1];
                            addressBytes[2] = www.value[i + 2];
                            addressBytes[3] = www.value[i + 3];
                            // IPAddress copies the array, so reusing addressBytes on each pass is
                            // fine.
                            response.Add(new IPAddress(addressBytes));
                        }
                        Logger.Log.Debug($"Parsed {response.Count} address(es) from response WWW option");
                    }
                    queried = true;
                }
            }
            catch (Exception e)
            {
                Logger.Log.Warn("Unable to query DHCP. "+e?.Message);
            }
            // Closing runs after both the success and the failure paths; a close error is ignored.
            try 
            { 
                socket?.Close(); 
            } 
            catch 
            {
            }
            return response;
        }

        /// <summary>
        /// Create a packet used to query the DHCP network for server ip addresses
        /// </summary>
        /// <param name="address"></param>
        /// <returns></returns>
        private static DHCPPacket CreatePacket(IPAddress address)
        {
            var packet = new DHCPPacket(address);

            // the first option in our request is dhcp message type 
            packet.options.Add(new DHCPOption()
            {
                length = 1,
                code = DHCPConstants.MESSAGE_TYPE,
                value = new byte[] { DHCPConstants.INFORM },
            });
            // next is the parameter request list, asking for particular info
            packet.options.Add(new DHCPOption()
            {
                length = 1,
                code = DHCPConstants.PARAMETER_REQUEST_LIST,
                value = new byte[] { DHCPConstants.WWW_SERVER },
            });

            return packet;
        }
    }
}
