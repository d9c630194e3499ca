/*
 * Bundles commands and selectable inputs under an instance Guid and a priority, exchanged as JSON.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DNC
{
	public class Notification
	{
		public Guid Instance { get; set; }
		public int Priority { get; set; }
		public IEnumerable<Command> Commands { get; set; } = new List<Command>();
		public IEnumerable<Response> Inputs { get; set; } = new List<Response>();

		public override string ToString()
		{
			// Command and Response have no ToString override, so each entry prints as its type
			// name.
			return string.Format("'{0}' Priority: {1}; Commands: [{2}]; Inputs: [{3}]", Instance, Priority, string.Join(",", Commands), string.Join(",", Inputs));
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

		public static Notification Deserialize(string content)
		{
			// Unlike Serialize, this lets exceptions from malformed content reach the caller.
			return JsonConvert.DeserializeObject<Notification>(content);
		}
	}
}
