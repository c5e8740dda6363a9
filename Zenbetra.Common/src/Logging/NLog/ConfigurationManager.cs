using System;
using System.IO;
using global::NLog;
using global::NLog.Config;
using global::NLog.Targets;

namespace Zenbetra.Common.Logging.NLog
{
    /// <summary>
    /// Sets NLog up once for the process. Neither method throws: a failure here must never stop the
    /// caller (ApiClient calls it from its static constructor).
    /// </summary>
    public static class ConfigurationManager
    {
        private static readonly object _lock = new object();

        /// <summary>
        /// Leaves a configuration that was loaded already (the add-in loads NLog\NLog.config) as it
        /// is; without one, logs Info and above to a daily file under the user's application data.
        /// </summary>
        public static void SetUpLogging()
        {
            try
            {
                lock (_lock)
                {
                    if (LogManager.Configuration != null)
                        return;

                    var config = new LoggingConfiguration();
                    var file = new FileTarget("file")
                    {
                        FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZenmeTro", "Logs", "${shortdate}.log"),
                        Layout = "${longdate}|${level:uppercase=true}|${var:version}|${logger}|${message}${onexception:inner=|${exception:format=tostring}}"
                    };
                    config.AddRule(LogLevel.Info, LogLevel.Fatal, file);
                    LogManager.Configuration = config;
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Makes sure logging is set up and stamps the add-in version on every entry (${var:version}).
        /// </summary>
        public static void SetUpEssentialLogging(string version)
        {
            try
            {
                SetUpLogging();
                lock (_lock)
                {
                    var config = LogManager.Configuration;
                    if (config != null)
                        config.Variables["version"] = version ?? string.Empty;
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
