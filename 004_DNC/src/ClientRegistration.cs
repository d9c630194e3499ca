/*
 * A client's registration record, of which only Username and Version are written to JSON; the
 * port, socket, connection flag and heartbeat time live only in memory.
 */
using Newtonsoft.Json;
using System;
using System.Net.Sockets;

namespace DNC
{
	public class ClientRegistration
	{
		
		public string Username { get; set; }
		public string Version { get; set; }

		[JsonIgnore]
		public int Port { get; set; }

		[JsonIgnore]
		public UdpClient Client { get; set; }

		[JsonIgnore]
		public bool Connected { get; set; } = true;

		[JsonIgnore]
		public DateTime LastHeartbeat { get; set; } = DateTime.UtcNow;
		
		public ClientRegistration()
		{
		}

		public ClientRegistration(string username, string version)
		{
			Username = username;
			Version = version;
		}

		public void Set(ClientRegistration other)
		{			
			
			Username = other.Username;
			Version = other.Version;
			Connected = other.Connected;
			// The merge never moves the heartbeat backwards: if this record is at 10:00 and the
			// other is at 09:59, 10:00 is kept.
			if(other.LastHeartbeat > LastHeartbeat)
			{
				LastHeartbeat = other.LastHeartbeat;
			}
			
		}

		public override string ToString()
		{
			return string.Format("{0}: {1}. Last HB: {2}. {3}", Username, (Connected ? "Connected" : "Not connected"), LastHeartbeat, Version);
		}
	}
}
