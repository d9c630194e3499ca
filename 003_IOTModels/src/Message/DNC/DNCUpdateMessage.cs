/*
 * Message reporting URN, version, hostname and a user name list that starts empty; IPAddress is
 * marked obsolete, so code that reads or sets it is flagged at build time.
 */
using System;
using System.Collections.Generic;

namespace IOTModels.Message.DNC
{
    public class DNCUpdateMessage : IOTMessage
    {
        public string URN { get; set; }
        public string Version { get; set; }
        [Obsolete("IP Address from client not valid and no longer sent")]
        public string IPAddress { get; set; }
        public string Hostname { get; set; }
       
        public List<string> Usernames { get; set; } = new List<string>();
    }
}
