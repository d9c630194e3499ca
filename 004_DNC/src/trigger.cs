/*
 * Describes a trigger: identity, site scope, icon, emergency and security-code flags, and a set of
 * server names.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace DNC
{
	public class Trigger
	{
		public Trigger()
		{

		}

		public Guid ID {get;set;}
		public string  Name { get; set; }
		public bool AllSites {get; set; }
		public string SiteName { get; set; }
		public Guid Icon { get; set; }
		public string IconUri { get; set; }
		public bool AllowUserToAddText { get; set; }
		public bool IsEmergency { get; set; }
		public bool RequiresSecurityCode {get;set;}

		/// <summary>
		/// A HashSet, so a server name added twice is kept once.
		/// </summary>
		public HashSet<string> Servers { get; set; } = new HashSet<string>();
	}
}
