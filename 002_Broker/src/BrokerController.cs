/*
 * Reads the raw POST body as a notification and hands it, with the ip route value, to
 * Program.ReceiveNotification as a local (not remote) notification, answering with that response
 * serialized as JSON.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;

namespace Broker
{
    /// <summary>
    /// Receives what the notification servers post to this machine, routed as {action}/{ip?}.
    /// </summary>
    public class BrokerController : ControllerBase
    {
        [HttpPost]
        public async Task<IActionResult> Notification(string ip)
        {
            var body = await new StreamReader(Request.Body).ReadToEndAsync();
            global::DNC.Notification notification;
            try
            {
                notification = global::DNC.Notification.Deserialize(body);
            }
            catch (Exception e)
            {
                Logger.Log.Warn("Unreadable notification from " + ip, e);
                notification = null;
            }
            // A body whose Deserialize throws and one that deserializes to null both end here, as
            // 400 with a serialized error.
            if (notification == null)
            {
                return BadRequest(new global::DNC.NotificationResponseError("Unreadable notification").Serialize());
            }
            return Content(Program.ReceiveNotification(notification, ip, false).Serialize(), "application/json");
        }
    }
}
