/*
 * Message carrying URN, path, payload, MIME type and an account id; the strings default to null
 * and AccountId to zero.
 */
namespace IOTModels.Message.DNC
{
    public class DNCPostMessage : IOTMessage
    {
        public string URN { get; set; }
        public string Path { get; set; }
        public string Payload { get; set; }
        public string MimeType { get; set; }

        public int AccountId { get; set; }
    }
}
