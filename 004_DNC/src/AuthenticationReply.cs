/*
 * JSON reply to an authentication, with success inferred from whether a token was issued.
 */
using Newtonsoft.Json;

namespace DNC
{
	public class AuthenticationReply
	{
		public bool Success { get; set; }

		public string Token { get; set; } = "";

		public AuthenticationReply()
		{

		}

		public AuthenticationReply(string token)
		{
			// A null or empty token gives Success false, and any non-empty token gives true.
			Success = !string.IsNullOrEmpty(token);
			Token = token;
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

		public static AuthenticationReply Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<AuthenticationReply>(content);
			}
			catch
			{
				return null;
			}
		}
	}
}
