/*
 * Message listing active and inactive entries as string lists, both starting empty rather than
 * null.
 */
using System.Collections.Generic;

namespace IOTModels.Message
{
    public class HeartbeatStatusMessage : IOTMessage
    {
        public List<string> Active { get; set; } = new List<string>();
        public List<string> InActive { get; set; } = new List<string>();
    }
}
