using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;

namespace Broker
{
    /// <summary>
    /// Receives audio on one UDP socket and copies each datagram to a loopback port for every
    /// registered user.
    /// </summary>
    public class AudioHandler
    {
        private readonly bool IsOSX;
        private readonly HashSet<string> EndpointNames = new HashSet<string>();
        private readonly ConcurrentBag<global::DNC.ClientRegistration> Clients = new ConcurrentBag<global::DNC.ClientRegistration>();
        private UdpClient UDPClient;

        public AudioHandler(bool isOSX)
        {
            IsOSX = isOSX;
        }

        /// <summary>
        /// Add a new UDP client endpoint to receive audio packets sent by the original multicast source
        /// 
        /// Generally,the UDP client either sends multicast audio (in which case all endpoints on the same sub network route receive the raw packet) or there are multiple unicast endpoints
        /// Unfortunately, due to the lack of multicast support on Windows, we had to write the below workaround. Not sure that this will apply for more clients or not
        /// </summary>
        public void AddEndpoint(global::DNC.ClientRegistration client)
        {
            // A username is added only once; StopAudio clears the names so users can be added
            // again.
            if (EndpointNames.Contains(client.Username))
            {
                return;
            }
            bool success = false;
            var random = new Random();
            // A random port can collide, so up to 5 attempts are made; after that the user gets no
            // endpoint.
            for (int i = 0; !success && i < 5; i++) // only retry 5 times
            {
                try
                {
                    var port = random.Next(13000, 65535);
                    var udpClient = new UdpClient();
                    // Connect only sets the default destination for Send; the UDP socket does not
                    // need a listener to exist.
                    udpClient.Connect(new IPEndPoint(IPAddress.Loopback, port)); // loopback will only resolve for the same port, which is fine since this end point will never send any audio
                    client.Client = udpClient;
                    client.Port = port;
                    success = true;
                }
                catch {}
            }
            if (!success)
            {
                Logger.Log.Warn("failed to create UDP client for " + client.Username);
                return;
            }
            Logger.Log.Debug($"adding endpoint {client.Username} {IPAddress.Loopback}:{client.Port}"); 
            EndpointNames.Add(client.Username);
            Clients.Add(client);
        }

        public async Task StartAudio(global::DNC.StartAudioCommand command)
        {
            try
            {
                var endpoint = new IPEndPoint(IPAddress.Parse(command.Address), command.Port);
                // Binds to the command's port on all local addresses; for multicast, the group is
                // joined on that same port.
                UDPClient = new UdpClient(endpoint.Port);
                if (command.IsMulticast)
                {
                    Logger.Log.Info($"starting multicast UDP client for {endpoint.Address}:{endpoint.Port}");
                    UDPClient.JoinMulticastGroup(endpoint.Address);
                }
                else
                {
                    Logger.Log.Info($"starting unicast UDP client for {endpoint.Port}");
                }
                // weirdness with windows, specifically adding this try catch to properly support older windows devices
                // https://stackoverflow.com/questions/5601612/recvfrom-returns-10054-after-sendto-over-udp
                // not sure if this is actually needed on the C# side AND the java side 
                if (!IsOSX)
                {
                    uint IOC_IN = 0x80000000;
                    uint IOC_VENDOR = 0x18000000;
                    uint SIO_UDP_CONNRESET = IOC_IN | IOC_VENDOR | 12;
                    UDPClient.Client.IOControl((int)SIO_UDP_CONNRESET, new byte[] { Convert.ToByte(false) }, null);
                }
            }
            catch (Exception e)
            {
                Logger.Log.Error("failed to create UDP client", e);
            }
            // Listen runs even when setup failed; with no socket, it throws at once and just logs
            // that the client was closed.
            await Listen();
        }

        public async Task Listen()
        {
            // this UDP client loop takes packets from our one listening socket and sends them to all endpoints created by instance connections 
            // alternatively, we could create multiple unicast UDP sockets and forward the packet ourselves, but this allows a single socket to listen/receive
            //  broadcast requests, which avoids having a socket for each instance type this can receive audio for
            try
            {
                while (true)
                {
                    // Runs until the socket is closed; StopAudio closing it throws out of the
                    // loop, which ends the task.
                    var result = await UDPClient.ReceiveAsync().ConfigureAwait(false);
                    var buffer = result.Buffer;
                    // A copy of the list, so endpoints added while sending do not break the loop;
                    // one failed endpoint does not stop the others.
                    foreach (var client in Clients.ToList())
                    {
                        try
                        {
                            client.Client.Send(buffer, buffer.Length);
                        }
                        catch (Exception e)
                        {
                            Logger.Log.Warn("error sending packet to " + client.Username + ". " + e.Message);
                        }
                    }
                }
            }
            catch 
            {
                Logger.Log.Debug("UDP Client was closed");
            }
        }

        /// <summary>
        /// Clears names and endpoints before closing the listening socket, so Listen may still
        /// forward to endpoints that were already closed, and those errors are only logged.
        /// </summary>
        public void StopAudio()
        {
            Logger.Log.Debug("cleaning up audio handler");
            EndpointNames.Clear();
            foreach (var client in Clients)
            {
                try
                {
                    client.Client?.Close();
                    client.Client = null;
                }
                catch (Exception e)
                {
                    Logger.Log.Warn("can't close client", e);
                }
            }
            Clients.Clear();
            try 
            { 
                UDPClient?.Close();
                UDPClient = null;
            } 
            catch (Exception e)
            {
                Logger.Log.Warn("can't close UDP Client", e);
            }
        }
    }
}
