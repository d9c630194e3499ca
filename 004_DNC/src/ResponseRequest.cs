/*
 * JSON request identifying an instance by Guid and an item by integer Id, plus a URN; Serialize
 * and Deserialize return null on failure rather than throwing.
 */
using Newtonsoft.Json;
using System;

namespace DNC
{
	public class ResponseRequest
	{
		public Guid InstanceId { get; set; }
		public int Id { get; set; }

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

		public static ResponseRequest Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<ResponseRequest>(content);
			}
			catch
			{
				return null;
			}
		}

		public string URN { get; set; } = "";

		public ResponseRequest()
		{

		}
	}
}
