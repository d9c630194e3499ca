/*
 * Plain data holder for a reply's title, body and prompt, each defaulting to an empty string.
 */
using Newtonsoft.Json;
using System.Security.Cryptography.X509Certificates;

namespace DNC
{
	public class ResponseReply
	{
		public string Title { get; set; } = "";
		public string Body { get; set; } = "";
		public string Prompt { get; set; } = "";

		public ResponseReply()
		{

		}
	}
}
