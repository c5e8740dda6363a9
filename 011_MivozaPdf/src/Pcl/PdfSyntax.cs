namespace Mivoza.Pdf.Pcl
{
    using System.Globalization;
    using System.Text;

    /// <summary>
    /// Lexical helpers of PDF syntax: name escaping, white space, byte comparison.
    /// </summary>
    internal static class PdfSyntax
    {
        /// <summary>
        /// Escapes a name as #xx where its characters are delimiters, white space, '#' or outside
        /// the printable ASCII range. With hasSlash the leading '/' is kept as it is.
        /// </summary>
        internal static string EscapeName(string name, bool hasSlash = false)
        {
            StringBuilder result = new StringBuilder(name.Length);
            int start = 0;
            if (hasSlash && name.StartsWith("/"))
            {
                result.Append('/');
                start = 1;
            }

            byte[] bytes = Encoding.UTF8.GetBytes(name.Substring(start));
            for (int i = 0; i < bytes.Length; i++)
            {
                byte b = bytes[i];
                if (b < 33 || b > 126 || "#()<>[]{}/%".IndexOf((char)b) >= 0)
                {
                    result.AppendFormat(CultureInfo.InvariantCulture, "#{0:X2}", b);
                }
                else
                {
                    result.Append((char)b);
                }
            }

            return result.ToString();
        }

        /// <summary>
        /// Replaces the #xx escapes of a name by the characters they stand for.
        /// </summary>
        internal static string UnescapeName(string name)
        {
            if (name.IndexOf('#') < 0)
            {
                return name;
            }

            byte[] bytes = new byte[name.Length];
            int count = 0;
            for (int i = 0; i < name.Length; i++)
            {
                int value;
                if (name[i] == '#' && i + 2 < name.Length && int.TryParse(name.Substring(i + 1, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out value))
                {
                    bytes[count++] = (byte)value;
                    i += 2;
                }
                else
                {
                    bytes[count++] = (byte)name[i];
                }
            }

            return Encoding.UTF8.GetString(bytes, 0, count);
        }

        /// <summary>
        /// True for the six PDF white-space characters.
        /// </summary>
        internal static bool IsWhiteSpace(int value)
        {
            return value == 0 || value == 9 || value == 10 || value == 12 || value == 13 || value == 32;
        }

        /// <summary>
        /// Returns the index of the first occurrence of token in buffer at or after offset, or -1.
        /// </summary>
        internal static int IndexOf(byte[] buffer, int offset, byte[] token)
        {
            for (int i = offset; i <= buffer.Length - token.Length; i++)
            {
                if (BytesEqual(buffer, i, token, 0, token.Length))
                {
                    return i;
                }
            }

            return -1;
        }

        /// <summary>
        /// True when length bytes of a from aOffset equal those of b from bOffset.
        /// </summary>
        internal static bool BytesEqual(byte[] a, int aOffset, byte[] b, int bOffset, int length)
        {
            if (aOffset + length > a.Length || bOffset + length > b.Length)
            {
                return false;
            }

            for (int i = 0; i < length; i++)
            {
                if (a[aOffset + i] != b[bOffset + i])
                {
                    return false;
                }
            }

            return true;
        }
    }
}
