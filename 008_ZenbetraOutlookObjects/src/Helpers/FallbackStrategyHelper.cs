/*
 * Runs a set of alternative functions in order, lazily, yielding the result of each one that
 * returns without throwing and logging a warning whenever a later one is tried. A failure is
 * caught and collected rather than rethrown, so it only hands control to the next function. After
 * every function has failed, the collected exceptions are thrown together in one
 * AggregateException.
 */
namespace Zenbetra.Outlook.Objects.Helpers
{
    using Common.Extensions;
    using NLog;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;

    public static class FallbackStrategyHelper
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();

        public static IEnumerable<T> ReturnFallbackStrategy<T>(params Func<T>[] methods)
        {
            int iteration = 0;
            List<Exception> capturedExceptions = new List<Exception>();
            Stopwatch methodTimer = new Stopwatch();
            foreach (var method in methods)
            {
                int currentExceptionCount = capturedExceptions.Count;
                T result = default(T);
                if (iteration > 0)
                {
                    Logger.Warn("Had to fallback to a backup extraction strategy.");
                }
                try
                {
                    TimeSpan methodTime = methodTimer.Time(() =>
                    {
                        result = method();
                    });
                    Logger.Trace($"Fallback strategy method took {methodTime.TotalMilliseconds}ms to execute.");
                }
                catch (Exception ex)
                {
                    capturedExceptions.Add(ex);
                    Logger.Warn("Non-critical exception encountered while using the fallback strategy.  Exception: " + ex.Message);
                }

                // An unchanged count shows this call did not throw; result alone cannot show that,
                // since default(T) may be a real return value.
                if (currentExceptionCount == capturedExceptions.Count)
                {
                    Logger.Trace("Fallback method executed with no exceptions.");
                    // Being an iterator, this pauses here; a caller using First() after the first
                    // function throws and the second succeeds gets the second's result, and the
                    // third never runs.
                    yield return result;
                }
                iteration += 1;
            }
            if (capturedExceptions.Count >= methods.Count())
            {
                AggregateException ex = new AggregateException("Encountered the following exceptions when attempting a fallback strategy.", capturedExceptions);
                Logger.Error("All fallback methods exhausted.  Exception: " + ex.Message);
                throw ex;
            }
        }
    }
}
