/*
 * Holds one shared log4net logger, named DNCBroker, for the broker.
 */
using log4net;

namespace Broker
{
    public class Logger
    {
        public static readonly ILog Log;

        static Logger()
        {
            Log = LogManager.GetLogger("DNCBroker");
        }
    }
}
