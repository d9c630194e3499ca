/*
 * Activation message sent as JSON, carrying the trigger Guid, origin URN and machine, display
 * text, security code and token; Serialize and Deserialize return null on failure.
 */
using Newtonsoft.Json;
using System;

namespace DNC
{
	public class Activation
	{
		public Guid TriggerID { get; set; } = Guid.Empty;
		public string URN { get; set; } = "";
		public string MachineId { get; set; } = "";
		
		public string Title { get; set; } = "";
		public string Body { get; set; } = "";
		public string SecurityCode { get; set; } = "";

		public string Token { get; set; } = "";

		public override string ToString()
		{
			// SecurityCode, Token and MachineId are left out of the text form.
			return string.Format("TriggerID: {0}, Title: {1}, Body: {2} | triggered by {3}", TriggerID, Title, Body, URN);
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

		public static Activation Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<Activation>(content);
			}
			catch
			{
				return null;
			}
		}
	}
	
}
