// Stand-in helper for how MAPI compares property values (used by the restriction and SQL stand-ins):
// dates with dates (a string read as a date), numbers as numbers, strings without regard to case.
using System;
using System.Globalization;

namespace OutlookHost
{
    public static partial class PropCompare
    {
        public static int Compare(object left, object right)
        {
            if (left is DateTime || right is DateTime)
            {
                return AsDate(left).CompareTo(AsDate(right));
            }
            if (IsNumber(left) && IsNumber(right))
            {
                return Convert.ToDecimal(left, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(right, CultureInfo.InvariantCulture));
            }
            if (left is byte[] bytes)
            {
                left = PropTags.ToHex(bytes);
            }
            return string.Compare(Convert.ToString(left, CultureInfo.InvariantCulture), Convert.ToString(right, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
        }

        private static DateTime AsDate(object value) =>
            value is DateTime date ? date : DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);

        private static bool IsNumber(object value) =>
            value is int || value is long || value is short || value is byte || value is double || value is float || value is decimal || value is uint;
    }
}
