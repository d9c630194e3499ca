/*
 * Defines the polymorphic commands carried in a notification: the JsonSubtypes converter reads
 * each JSON object's CommandType string and builds the matching subclass, and each subclass
 * returns its tag from the CommandType override so serialized commands round-trip to the same
 * type.
 */
using JsonSubTypes;
using Newtonsoft.Json;
using System;

namespace DNC
{
	[JsonConverter(typeof(JsonSubtypes), "CommandType")]
	[JsonSubtypes.KnownSubType(typeof(TextCommand), TextCommand.Text)]
	[JsonSubtypes.KnownSubType(typeof(ImageCommand), ImageCommand.Image)]
	[JsonSubtypes.KnownSubType(typeof(StoredAudioCommand), StoredAudioCommand.StoredAudio)]
	[JsonSubtypes.KnownSubType(typeof(StartAudioCommand), StartAudioCommand.StartAudio)]
	[JsonSubtypes.KnownSubType(typeof(StopAudioCommand), StopAudioCommand.StopAudio)]
	[JsonSubtypes.KnownSubType(typeof(ClearDisplayCommand), ClearDisplayCommand.ClearDisplay)]
	[JsonSubtypes.KnownSubType(typeof(DoneCommand), DoneCommand.Done)]
	public class Command
	{
		/// <summary>
		/// Tags live on the base class, so the attributes above and each subclass read one shared
		/// string; changing a value changes both the written tag and the lookup key.
		/// </summary>
		public const string Text = "Text";
		public const string Image = "Image";
		/// <summary>
		/// The StoredAudio tag is written as StoredMedia, not as the member name.
		/// </summary>
		public const string StoredAudio = "StoredMedia";
		public const string StartAudio = "Start_Rx_Audio";
		public const string StopAudio = "Stop_Rx_Audio";
		public const string ClearDisplay = "Clear_Display";
		public const string Done = "Done";

		/// <summary>
		/// Get-only, yet still written by Newtonsoft; when reading, the converter uses it only to
		/// choose the type, since there is no setter.
		/// </summary>
		public virtual string CommandType { get; }

		public Command()
		{
		}
	}

	public class TextCommand : Command
	{
		public override string CommandType { get { return Text; } }
		public string Title { get; set; }
		public string Body { get; set; }
		public string Prompt { get; set; }
		public string Color { get; set; }
	}

	public class ImageCommand : Command
	{
		public override string CommandType { get { return Image; } }
		public string ImageUri { get; set; }
		public string MimeType { get; set; }
		public int Index { get; set; }
	}

	public class StoredAudioCommand : Command
	{
		public override string CommandType { get { return StoredAudio; } }
		public string Uri { get; set; }
		public string MimeType { get; set; }
		public int Index { get; set; }
	}

	public class StartAudioCommand : Command
	{
		public override string CommandType { get { return StartAudio; } }
		public string Address { get; set; }
		public int Port { get; set; }
		public bool IsMulticast { get; set; }
		public int ClientPort { get; set; }
	}

	public class StopAudioCommand : Command
	{
		public override string CommandType { get { return StopAudio; } }
	}

	public class DoneCommand : Command
	{
		public override string CommandType { get { return Done; } }
		public bool Notification { get; set; }
	}

	public class ClearDisplayCommand : Command
	{
		public override string CommandType { get { return ClearDisplay; } }
	}
}
