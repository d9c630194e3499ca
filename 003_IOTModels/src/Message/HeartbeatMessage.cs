/*
 * Message carrying an unsigned 64-bit sequence number that starts at zero.
 */
namespace IOTModels.Message
{
    public class HeartbeatMessage: IOTMessage
    {
        public ulong SequenceNumber { get; set; } 
    }
}
