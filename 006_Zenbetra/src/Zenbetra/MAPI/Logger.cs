/*
 * Joins a trace, an optional value and optional timings into one line and writes it to the given
 * NLog logger at a level taken from LogEntryType, with the exception attached. Every error inside,
 * including a null logger, is caught and dropped, so logging never throws to the caller.
 */
using NLog;
using System;
using Zenbetra.Common.Logging;

namespace Zenbetra.MAPI
{
    public class Logger
    {
        public static void createLogEntry(
            ILogger logger,
            LogEntryType level,
            string trace,
            string value = "",
            Exception err = null,
            string timings = ""
        )
        {
            string traceEntry = string.Empty;
            string valueEntry = string.Empty;
            string timeEntry = string.Empty;

            try
            {
                // Null, empty or whitespace-only values add nothing; for trace "Load" and value
                // "42" the entry is "Load, value: 42".
                if (!String.IsNullOrWhiteSpace(value))
                {
                    valueEntry = ", value: " + value;
                }

                if (!String.IsNullOrWhiteSpace(timings))
                {
                    // The first character of timings is dropped, so "xtotal=12" adds ", total=12".
                    timeEntry = ", " + timings.Substring(1, timings.Length - 1);
                }
                
                traceEntry = trace + valueEntry + timeEntry;

                // Verbose is written as Trace and Metric as Info; levels not listed here are not logged.
                switch (level)
                {
                    case LogEntryType.Fatal:
                        logger.Fatal(err, traceEntry);
                        break;
                    case LogEntryType.Error:
                        logger.Error(err, traceEntry);
                        break;
                    case LogEntryType.Warning:
                        logger.Warn(err, traceEntry);
                        break;
                    case LogEntryType.Debug:
                        logger.Debug(err, traceEntry);
                        break;
                    case LogEntryType.Info:
                        logger.Info(err, traceEntry);
                        break;
                    case LogEntryType.Trace:
                    case LogEntryType.Verbose:
                        logger.Trace(err, traceEntry);
                        break;
                    case LogEntryType.Metric:
                        logger.Info(err, traceEntry);
                        break;
                }

            }
            catch (Exception)
            {
            }
        }
    }
}
