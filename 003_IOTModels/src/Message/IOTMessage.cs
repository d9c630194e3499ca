/*
 * Base message whose Type returns the runtime class name, e.g. HeartbeatMessage; ReregisterMessage
 * adds no fields.
 */
using System;

namespace IOTModels.Message
{
    public class IOTMessage
    {
        public string Type
        {
            get
            {
                return GetType().Name;
            }
        }
    }

    public class ReregisterMessage : IOTMessage
    {

    }
}
