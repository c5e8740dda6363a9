/*
 * Exposes one shared NLog logger, created once when the class is first used, through the static
 * Instance property.
 */
using NLog;

namespace Zenbetra.Outlook.WPF
{
    class Logger
    {
        private static readonly NLog.Logger logger = LogManager.GetCurrentClassLogger();

        public static NLog.Logger Instance
        {
            get
            {
                return logger;
            }
        }
    }
}
