/*
 * Extends ClientSettings with broker-side state: the server IP, the registration and provisioning
 * times, and the manual and reregister flags. Set merges another instance into this one. It keeps
 * the existing Id when the incoming Id is empty, only moves LastRegistration forward, and only
 * ever switches Manual on. Differs compares the ClientSettings fields and Ip and ignores the
 * broker-only fields.
 */
using System;
using DNC;

namespace Broker
{
    public class Settings : ClientSettings
    {
        public bool Manual { get; set; }
        /// <summary>
        /// MinValue is earlier than any real time, so the first LastRegistration that Set merges in
        /// always replaces it.
        /// </summary>
        public DateTime LastRegistration { get; set; } = DateTime.MinValue;
        public DateTime LastProvided { get; set; } = DateTime.UtcNow;
        public bool Reregister { get; set; } = true;
        public string Ip { get; set; } = "";

        public Settings() { }

        public Settings(string ip)
        {
            Ip = ip;
        }

        /// <summary>
        /// Copies the ClientSettings fields listed below and takes the IP from the caller, while
        /// the broker-only fields keep their defaults.
        /// </summary>
        public Settings(ClientSettings settings, string ip)
        {
            this.Id = settings.Id;
            this.RemoteKey = settings.RemoteKey;
            this.AccountId = settings.AccountId;
            this.Version = settings.Version;
            this.EnforceProvisioning = settings.EnforceProvisioning;
            this.ListenPort = settings.ListenPort;
            this.HeartbeatInterval = settings.HeartbeatInterval;
            this.PriorityThreshold = settings.PriorityThreshold;
            this.EmergencyTrigger = settings.EmergencyTrigger;
            Ip = ip;
        }

        /// <summary>
        /// LastProvided and Reregister are not merged, so this instance keeps its own values for
        /// them.
        /// </summary>
        public void Set(Settings other)
        {
            if (other.Id != Guid.Empty)
            {
                Id = other.Id;
            }
            this.RemoteKey = other.RemoteKey;
            this.AccountId = other.AccountId;
            this.Version = other.Version;
            this.EnforceProvisioning = other.EnforceProvisioning;
            this.ListenPort = other.ListenPort;
            this.HeartbeatInterval = other.HeartbeatInterval;
            this.PriorityThreshold = other.PriorityThreshold;
            this.EmergencyTrigger = other.EmergencyTrigger;
            Ip = other.Ip;

            // For example, if this instance has 10:00 and other has 09:00, 10:00 is kept; an older
            // value never rolls the time back.
            if (other.LastRegistration > LastRegistration)
            {
                LastRegistration = other.LastRegistration;
            }

            // Set can turn Manual on but never turns it off.
            if (other.Manual)
            {
                Manual = other.Manual;
            }
        }

        /// <summary>
        /// Id, Manual, LastRegistration, LastProvided and Reregister are left out, so two instances
        /// that differ only in registration time compare as equal.
        /// </summary>
        public bool Differs(Settings other)
        {
            return this.ListenPort != other.ListenPort ||
                this.HeartbeatInterval != other.HeartbeatInterval ||
                this.PriorityThreshold != other.PriorityThreshold ||
                this.EmergencyTrigger != other.EmergencyTrigger ||
                Ip != other.Ip ||
                this.AccountId != other.AccountId ||
                this.RemoteKey != other.RemoteKey ||
                this.Version != other.Version ||
                this.EnforceProvisioning != other.EnforceProvisioning;
        }
    }
}
