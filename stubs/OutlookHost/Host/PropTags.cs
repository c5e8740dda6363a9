// Stand-in helper for MAPI property tags (what the MAPI subsystem does under Redemption): maps the tags and
// DASL names the code uses onto the properties of an in-memory message, and converts binary values.
using System;
using System.Globalization;
using System.Linq;

namespace OutlookHost
{
    public static partial class PropTags
    {
        public const string ProptagUrl = "http://schemas.microsoft.com/mapi/proptag/";
        public const string PS_PUBLIC_STRINGS = "{00020329-0000-0000-C000-000000000046}";

        public static string ToHex(byte[] bytes) => string.Concat(bytes.Select(b => b.ToString("X2")));

        public static byte[] FromHex(string hex) =>
            Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();

        /// <summary>
        /// Parses "0x0FFF0102", "http://schemas.microsoft.com/mapi/proptag/0x0FFF0102" or a number into a tag;
        /// returns false for anything else.
        /// </summary>
        public static bool TryParse(object name, out int tag)
        {
            tag = 0;
            if (name is int i)
            {
                tag = i;
                return true;
            }
            var s = name as string;
            if (s == null)
            {
                return false;
            }
            if (s.StartsWith(ProptagUrl, StringComparison.OrdinalIgnoreCase))
            {
                s = s.Substring(ProptagUrl.Length);
            }
            if (s.StartsWith("0x", StringComparison.OrdinalIgnoreCase)
                && uint.TryParse(s.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var u))
            {
                tag = unchecked((int)u);
                return true;
            }
            return false;
        }
    }
}
