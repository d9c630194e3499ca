/*
 * Describes a client machine by address, users, platform and version, and can be written to JSON
 * or copied field by field.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DNC
{
	public class Client
	{ 
		/// <summary>
		/// Substituted for a null Version when a Client is copied.
		/// </summary>
		public static readonly string UnknownVersion = "Unknown";

		public string IP { get; set; }
		public int Port { get; set; }
		public string URN { get; set; }
		public string Hostname { get; set; }
		public List<string> Users { get; set; }
		public string MachineId { get; set; }
		public string Platform { get; set; }
		public string Version { get; set; }
		public string Token { get; set; }
		public bool EnableRemote { get; set; }

		public Client()
		{
		}

		public Client(Client other)
		{
			IP = other.IP;
			Port = other.Port;
			URN = other.URN;
			Hostname = other.Hostname;
			// ToList builds a new list, so the copy and the source never share one; a null list
			// becomes empty.
			Users = (other.Users ?? new List<string>()).ToList();
			MachineId = other.MachineId;
			Platform = other.Platform;
			Version = other.Version ?? UnknownVersion;
			EnableRemote = other.EnableRemote;
			Token = other.Token;
		}

		public override string ToString()
		{
			// Unlike the copy constructor, a null Users list is shown as n/a rather than replaced.
			string users = Users == null ? "n/a" : string.Join(",", Users);

			return string.Format("'{0}' {1}:{2} {3}@{4}; {5}|{6}; enableRemote: {7}; v:{8}", URN, IP, Port, MachineId, Platform, users, Hostname, EnableRemote, Version);
		}

		public string Serialize()
		{
			try
			{
				return JsonConvert.SerializeObject(this);
			}
			catch
			{

				return null;
			}
		}

		public static ClientSettings Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<ClientSettings>(content);
			}
			catch
			{
				return null;
			}
		}
	}
}
