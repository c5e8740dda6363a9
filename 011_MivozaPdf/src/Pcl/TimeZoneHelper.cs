namespace Mivoza.Pdf.Pcl
{
    using System;

    /// <summary>
    /// Time zone helper of the PDF date writers.
    /// </summary>
    internal static class TimeZoneHelper
    {
        /// <summary>
        /// Returns the offset of local time from UTC at the given time.
        /// </summary>
        internal static TimeSpan GetUtcOffset(DateTime value)
        {
            return TimeZoneInfo.Local.GetUtcOffset(value);
        }
    }
}
