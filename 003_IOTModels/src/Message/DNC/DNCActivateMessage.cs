/*
 * Activation request message carrying an account, trigger Guid, machine, title, body, URN,
 * security code and token, with a one-line ToString summary.
 */
using System;

namespace IOTModels.Message.DNC
{
    public class DNCActivateMessage: IOTMessage
    {
        public int AccountId { get; set; }
        public Guid TriggerId { get; set; }
        public string MachineId { get; set; }
        public string Title { get; set; }
        public string Body { get; set; }
        public string URN { get; set; }
        public string SecurityCode { get; set; }

        public string Token { get; set; } 

        /// <summary>
        /// Prints trigger, title, body, URN and account in that order; MachineId, SecurityCode and
        /// Token are left out of the text.
        /// </summary>
        public override string ToString()
        {
            return string.Format("TriggerID: {0}, Title: {1}, Body: {2} | triggered by {3} to {4}", this.TriggerId, this.Title, this.Body, this.URN, this.AccountId);
        }
    }
}
