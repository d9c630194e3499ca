/*
 * Client configuration exchanged as JSON; the property initializers supply defaults, which stay in
 * place for any property a deserialized document leaves out, and Serialize and Deserialize return
 * null on failure.
 */
using Newtonsoft.Json;
using System;

namespace DNC
{
	public class ClientSettings
	{
		public Guid Id { get; set; }

		public int AccountId { get; set; }
		public bool EnforceProvisioning { get; set; } = true;
		public int ListenPort { get; set; } = 3001;
		/// <summary>
		/// Read as seconds, as ToString labels it.
		/// </summary>
		public int HeartbeatInterval { get; set; } = 120;
		public int PriorityThreshold { get; set; } = 8;
		public Guid EmergencyTrigger { get; set; } = Guid.Empty;
		public string RemoteKey { get; set; } = "";
		public string Version { get; set; } = "0.0.0.0";

		public ClientSettings()
		{

		}

		public override string ToString()
		{
			// Lists only Id, port, heartbeat interval and threshold, so RemoteKey, AccountId and
			// EmergencyTrigger stay out of the summary.
			return string.Format("{0}: Port {1}; Heartbeat Interval {2} secs; Priority Threshold {3}", Id, ListenPort, HeartbeatInterval, PriorityThreshold);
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
