// Stand-in for the network's DHCP server: answers each DHCPINFORM with an ACK whose option 72
// (WWW server) lists the notification servers' addresses, using the broker's own packet classes.
// Run it only inside a network namespace (scripts/netns.sh): it listens for broadcasts on port 67.
//   DhcpResponder 10.213.0.1,10.213.0.7
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Broker;

var servers = args[0].Split(',').SelectMany(ip => IPAddress.Parse(ip).GetAddressBytes()).ToArray();
using var socket = new UdpClient(new IPEndPoint(IPAddress.Any, 67)) { EnableBroadcast = true };
Console.WriteLine("answering DHCPINFORM on port 67");
while (true)
{
    var from = new IPEndPoint(IPAddress.Any, 0);
    var request = DHCPPacket.Parse(socket.Receive(ref from));
    if (!request.options.Any(o => o.code == DHCPConstants.MESSAGE_TYPE && o.value.SequenceEqual(new[] { DHCPConstants.INFORM })))
    {
        continue;
    }
    var reply = new DHCPPacket { op = 2, xid = request.xid, ciaddr = request.ciaddr, chaddr = request.chaddr };
    reply.options.Add(new DHCPOption { code = DHCPConstants.MESSAGE_TYPE, length = 1, value = new byte[] { 5 } });
    reply.options.Add(new DHCPOption { code = DHCPConstants.WWW_SERVER, length = (byte)servers.Length, value = servers });
    var client = new IPAddress(request.ciaddr);
    socket.Send(reply.GetBytes(), new IPEndPoint(client, 68));
    Console.WriteLine($"answered {client}");
}
