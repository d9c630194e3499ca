/*
 * Login request sent as JSON, carrying the caller's identity and credentials; Serialize and
 * Deserialize return null instead of throwing.
 */
using Newtonsoft.Json;

namespace DNC
{
	public class AuthenticationRequest
	{
		public string URN { get; set; } = "";
		public string MachineId { get; set; } = "";

		public string Username { get; set; } = "";
		public string Password { get; set; } = "";

		public override string ToString()
		{
			// Password and MachineId are left out of this text.
			return string.Format("URN: {0}, Username: {1}", URN, Username);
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

		public static AuthenticationRequest Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<AuthenticationRequest>(content);
			}
			catch
			{
				return null;
			}
		}
	}
}
