/*
 * Reply message with Result and Status strings, both null until set.
 */
namespace IOTModels.Message.DNC
{
    public class DNCActivateReply: IOTMessage
    {
        public string Result { get; set; }
        public string Status { get; set; }
    }
}
