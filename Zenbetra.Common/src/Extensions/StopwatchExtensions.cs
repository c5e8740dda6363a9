using System;
using System.Diagnostics;

namespace Zenbetra.Common.Extensions
{
    public static class StopwatchExtensions
    {
        /// <summary>
        /// Runs the action on a restarted stopwatch and returns how long it took.
        /// </summary>
        public static TimeSpan Time(this Stopwatch stopwatch, Action action)
        {
            stopwatch.Restart();
            try
            {
                action();
            }
            finally
            {
                stopwatch.Stop();
            }
            return stopwatch.Elapsed;
        }
    }
}
