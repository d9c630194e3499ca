/*
 * Reports whether a notification reached named users, the lock screen or neither, plus a separate
 * error-message type; both serialize to JSON and return null on failure.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;

namespace DNC
{
	public class NotificationResponse
	{
		public List<string> SentToUsers { get; set; } = new List<string>();
		public bool SentToLockscreen { get; set; }

		/// <summary>
		/// True only when nothing was delivered; being get-only, it is written to JSON but skipped
		/// when read back.
		/// </summary>
		public bool Ignored { get { return !SentToLockscreen && !SentToUsers.Any(); } }

		public NotificationResponse()
		{

		}

		public NotificationResponse(List<string> sentToUsers, bool sentToLockscreen = false)
		{
			// A null list is swapped for an empty one, so Ignored never calls Any on null from
			// this path.
			SentToUsers = sentToUsers ?? new List<string>();
			SentToLockscreen = sentToLockscreen;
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

		public static NotificationResponse Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<NotificationResponse>(content);
			}
			catch
			{
				return null;
			}
		}
	}
	

	public class NotificationResponseError
	{
		/// <summary>
		/// A public field, which Newtonsoft serializes like a property.
		/// </summary>
		public string Message = "";

		public NotificationResponseError(string msg)
		{
			Message = msg;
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

		public static NotificationResponseError Deserialize(string content)
		{
			try
			{
				return JsonConvert.DeserializeObject<NotificationResponseError>(content);
			}
			catch
			{
				return null;
			}
		}
	}
}
