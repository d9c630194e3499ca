/*
 * Message with account, instance Guid, integer id and URN; Data starts as an empty map, so entries
 * can be added without a null check.
 */
using System;
using System.Collections.Generic;

namespace IOTModels.Message.DNC
{
    public class DNCResponseMessage : IOTMessage
    {
        public int AccountId { get; set; }
        public Guid InstanceId { get; set; }
        public int Id { get; set; } 
        public string URN { get; set; }
        public Dictionary<string, string> Data { get; set; } = new Dictionary<string, string>();
    }
}
