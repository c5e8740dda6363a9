namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Globalization;
    using System.Text;

	/// <summary>
	/// Static helpers that encode PDF text strings, hex strings and dates, parse numbers from raw
	/// bytes and parse PDF date strings back into DateTime.
	/// </summary>
	internal class PdfStringHelper
	{
        public PdfStringHelper()
        {

        }

        /// <summary>
        /// Returns null for null input. When PdfEncoding.NeedsUnicode returns true, the result
        /// is the big-endian UTF-16 byte order mark FE FF followed by two bytes per UTF-16 code
        /// unit; otherwise GetBytes produces the bytes.
        /// </summary>
        internal static byte[] EncodeTextString(string value)
        {
            byte[] result = null;

            if (value != null)
            {
                if (Mivoza.Pdf.Core.Encodings.PdfEncoding.NeedsUnicode(value))
                {
                    // Two bytes per code unit plus two for the mark: "Ab" gives 6 bytes.
                    result = new byte[(value.Length * 2) + 2];
                    result[0] = (byte)0xFE;
                    result[1] = (byte)0xFF;

                    System.Text.Encoding.BigEndianUnicode.GetBytes(value, 0, value.Length, result, 2);
                }
                else
                {
                    result = PdfDocEncoding.Instance.GetBytes(value);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns an empty string when data is null or length is not positive. A leading FE FF
        /// selects big-endian UTF-16 and FF FE little-endian. The two mark bytes count in length
        /// but are not decoded. Anything else goes to GetString.
        /// </summary>
        internal static string DecodeTextString(byte[] data, int offset, int length)
        {
            if (data != null && length > 0)
            {
                if (data.Length >= offset + length)
                {
                    // this is possible UFT16 encoding
                    if (offset + 1 < data.Length)
                    {
                        if (data[offset] == (byte)0xfe && data[offset + 1] == (byte)0xff)
                        {
                            return System.Text.Encoding.BigEndianUnicode.GetString(data, offset + 2, length - 2);
                        }
                        else if (data[offset] == (byte)0xff && data[offset + 1] == (byte)0xfe)
                        {
                            return System.Text.Encoding.Unicode.GetString(data, offset + 2, length - 2);
                        }
                    }

                    return PdfDocEncoding.Instance.GetString(data, offset, length);
                }
                else
                {
                    return PdfDocEncoding.Instance.GetString(data, offset, length);
                }
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Hex string in angle brackets with two uppercase digits per byte: { 0x0A, 0xFF } gives
        /// "&lt;0AFF&gt;"; null or empty data gives "&lt;&gt;".
        /// </summary>
        internal static string ToHexString(byte[] data)
        {
            StringBuilder builder = new StringBuilder();
            builder.Append("<");
            if (data != null)
            {
                for (int i = 0; i < data.Length; i++)
                {
                    builder.AppendFormat(CultureInfo.InvariantCulture, "{0:X02}", data[i]);
                }
            }

            builder.Append(">");
            return builder.ToString();
        }

        /// <summary>
        /// Scans from the last byte back to offset. Each digit is weighted by the number of digits
        /// already seen to its right. A '.' divides the total so far, turning those digits into the
        /// fraction, and a '-' negates it. Example "12.5": 5, then '.' gives 0.5, then 2.5, then
        /// 12.5. Whitespace and other bytes are skipped. The caller must ensure that offset +
        /// length is within data.
        /// </summary>
        internal static double ParseNumber(byte[] data, int offset, int length)
        {
            double result = 0;
            double multiplier = 1;
            for (int index = offset + length - 1; index >= offset; index--)
            {
                switch (data[index])
                {
                    case 10:
                    case 13:
                    case 32:
                        continue;
                    case (byte)'.': //46
                        // The multiplier restarts at 1 so digits left of the point are whole units
                        // again.
                        result /= multiplier;
                        multiplier = 1;
                        continue;
                    case (byte)'-': //45
                        result = -result;
                        continue;
                    case (byte)'0': //48
                    case (byte)'1': //49
                    case (byte)'2': //50
                    case (byte)'3': //51
                    case (byte)'4': //52
                    case (byte)'5': //53
                    case (byte)'6': //54
                    case (byte)'7': //55
                    case (byte)'8': //56
                    case (byte)'9': //57
                        result += (data[index] - 48) * multiplier;
                        multiplier *= 10;
                        continue;
                    default:
                        continue;
                }
            }

            return result;
        }

        /// <summary>
        /// DateTime.MinValue stands for "not set" and is replaced with the current time.
        /// </summary>
        internal static string ToXmpDate(DateTime value)
        {
            if (value == DateTime.MinValue)
            {
                value = DateTime.Now;
            }

            string result = value.ToString(@"yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture); //2014-09-13T00:00:00+07:00, yyyy-MM-ddTHH:mm:ssK is not cross platform
            TimeSpan utcOffset = TimeZoneHelper.GetUtcOffset(value);
            // The sign comes from Ticks rather than Hours because an offset of -00:30 has Hours
            // equal to 0 and would otherwise print as "+".
            string sign = utcOffset.Ticks < 0 ? @"-" : @"+";

            // Hours and minutes are written as absolute values because the sign is already
            // emitted.
            int hours = utcOffset.Hours < 0 ? -utcOffset.Hours : utcOffset.Hours;
            int minutes = utcOffset.Minutes < 0 ? -utcOffset.Minutes : utcOffset.Minutes;
            result = result + sign + hours.ToString("00", CultureInfo.InvariantCulture) + @":" + minutes.ToString("00", CultureInfo.InvariantCulture);

            return result;
        }

        /// <summary>
        /// Produces a PDF date string "D:yyyyMMddHHmmss" followed by a sign and the offset as
        /// HH'mm'. DateTime.MinValue is replaced with the current time.
        /// </summary>
        internal static string ToPdfDate(DateTime value)
        {
            if (value == DateTime.MinValue)
            {
                value = DateTime.Now;
            }

            string result = @"D:" + value.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture); // pdf format D:20140913000000+07'00'
            TimeSpan utcOffset = TimeZoneHelper.GetUtcOffset(value);
            string sign = utcOffset.Ticks < 0 ? @"-" : @"+";

            int hours = utcOffset.Hours < 0 ? -utcOffset.Hours : utcOffset.Hours;
            int minutes = utcOffset.Minutes < 0 ? -utcOffset.Minutes : utcOffset.Minutes;
            result = result + sign + hours.ToString("00", CultureInfo.InvariantCulture) + @"'" + minutes.ToString("00", CultureInfo.InvariantCulture) + "'";

            return result;
        }

        /// <summary>
        /// Parses "D:yyyyMMddHHmmss" with an optional offset. The "D:" prefix is optional. Returns
        /// DateTime.MinValue for null or empty input, or when the 14-digit part does not parse.
        /// </summary>
        internal static DateTime ParsePdfDate(string value)
        {
            DateTime result = DateTime.MinValue;

            if (!string.IsNullOrEmpty(value))
            {
                if (value.StartsWith(@"D:"))
                {
                    value = value.Substring(2);
                }

                // Everything from the first '+', '-' or 'Z' onward is the zone; the rest must be
                // exactly the 14 date digits.
                int zoneIndex = value.IndexOfAny(new[] { '+', '-', 'Z' });
                string zone = @"";
                if (zoneIndex != -1)
                {
                    zone = value.Substring(zoneIndex);
                    value = value.Substring(0, zoneIndex);
                }

                int sign = 1;

                if (zone.Length > 0 && !zone.StartsWith(@"Z"))
                {
                    if (zone.StartsWith(@"-"))
                    {
                        sign = -1;
                    }

                    zone = zone.Substring(1);
                    // "+05'30'" becomes "0530": HH from the first two digits and mm from the next
                    // two.
                    zone = zone.Replace("'", "");
                }
                else
                {
                    // A missing zone or 'Z' means a zero offset.
                    zone = @"0000";
                }

                try
                {
                    result = DateTime.ParseExact(value, "yyyyMMddHHmmss", CultureInfo.InvariantCulture);

                    int hours = sign * int.Parse(zone.Substring(0, 2));
                    int minutes = sign * int.Parse(zone.Substring(2, 2));

                    // Subtracting the offset gives UTC. For "20140913000000+07'00'" that is
                    // 2014-09-12 17:00, which ToLocalTime then converts because the parsed kind is
                    // Unspecified.
                    result = result.AddHours(-hours);
                    result = result.AddMinutes(-minutes);
                    result = result.ToLocalTime();
                }
                catch { }
            }

            return result;
        }
	}
}
