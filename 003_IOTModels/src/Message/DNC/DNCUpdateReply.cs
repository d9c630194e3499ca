/*
 * Reply message holding one success flag, false unless set.
 */
namespace IOTModels.Message.DNC
{
    public class DNCUpdateReply : IOTMessage
    {
        public bool Success { get; set; }
    }
}
