namespace Mivoza.Pdf.Pcl
{
    using System.Globalization;
    using System.IO;

    /// <summary>
    /// Writes PDF syntax (text, integers, reals) to a stream as ASCII bytes.
    /// </summary>
    internal static partial class PdfSyntaxWriter
    {
        /// <summary>
        /// Writes the text as bytes, one byte per character.
        /// </summary>
        internal static void WriteText(Stream stream, string text)
        {
            for (int i = 0; i < text.Length; i++)
            {
                stream.WriteByte((byte)text[i]);
            }
        }

        /// <summary>
        /// Writes the file header: the version line and a comment line of bytes above 127, which
        /// marks the file as binary.
        /// </summary>
        internal static void WriteHeader(Stream stream, string version)
        {
            WriteText(stream, "%PDF-" + version + "\n%\u00E2\u00E3\u00CF\u00D3\n");
        }

        /// <summary>
        /// Writes each integer followed by a space.
        /// </summary>
        internal static void WriteIntegers(Stream stream, params long[] values)
        {
            for (int i = 0; i < values.Length; i++)
            {
                WriteText(stream, values[i].ToString(CultureInfo.InvariantCulture));
                stream.WriteByte((byte)' ');
            }
        }

        /// <summary>
        /// Writes each real number followed by a space, without exponent and with at most five
        /// decimals.
        /// </summary>
        internal static void WriteReals(Stream stream, params double[] values)
        {
            for (int i = 0; i < values.Length; i++)
            {
                string text = values[i].ToString("0.#####", CultureInfo.InvariantCulture);
                WriteText(stream, text == "-0" ? "0" : text);
                stream.WriteByte((byte)' ');
            }
        }

        /// <summary>
        /// Writes count numbers of values from offset, each followed by a space.
        /// </summary>
        internal static void WriteReals(Stream stream, double[] values, int offset, int count)
        {
            for (int i = offset; i < offset + count; i++)
            {
                WriteReals(stream, values[i]);
            }
        }

        /// <summary>
        /// Writes count color components of values from offset and the device color operator that
        /// fits their number: 1 gray (G/g), 3 RGB (RG/rg), 4 CMYK (K/k); upper case strokes.
        /// </summary>
        internal static void WriteDeviceColor(Stream stream, double[] values, int offset, int count, bool stroke)
        {
            WriteReals(stream, values, offset, count);
            string op = count == 1 ? "g" : count == 3 ? "rg" : "k";
            WriteText(stream, (stroke ? op.ToUpperInvariant() : op) + "\n");
        }
    }
}
