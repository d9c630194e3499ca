/*
 * Reply message with title, body and prompt strings, all null by default.
 */
namespace IOTModels.Message.DNC
{
    public class DNCResponseReply : IOTMessage
    {
        public string Title { get; set; }
        public string Body { get; set; }
        public string Prompt { get; set; }
    }
}
