/*
 * Reply to an activation keyed by TriggerID, with an outcome level and status text.
 */
using Newtonsoft.Json;
using System;

namespace DNC
{
	public enum ActivationStatusType
	{
		Success,
		Info,
		Warning,
		Error
	}

	public class ActivationResponse
	{
		public Guid TriggerID { get; set; }
		/// <summary>
		/// Serialized as a number by default: Success is 0 through Error at 3.
		/// </summary>
		public ActivationStatusType Result { get; set; }
		public string Status { get; set; }
		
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

		public static ActivationResponse Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<ActivationResponse>(content);
			}
			catch
			{
				return null;
			}
		}
	}
}
