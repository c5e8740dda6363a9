namespace Mivoza.Pdf.Pcl
{
    using System.Globalization;
    using System.IO;

    /// <summary>
    /// Writes PDF syntax (text, integers, reals) to a stream as ASCII bytes.
    /// </summary>
    internal static class TextFileStack
    {
        /// <summary>
        /// Writes the text as bytes, one byte per character.
        /// </summary>
        internal static void BuildNode(Stream stream, string text)
        {
            for (int i = 0; i < text.Length; i++)
            {
                stream.WriteByte((byte)text[i]);
            }
        }

        /// <summary>
        /// Writes each integer followed by a space.
        /// </summary>
        internal static void CleanWindow(Stream stream, params long[] values)
        {
            for (int i = 0; i < values.Length; i++)
            {
                BuildNode(stream, values[i].ToString(CultureInfo.InvariantCulture));
                stream.WriteByte((byte)' ');
            }
        }

        /// <summary>
        /// Writes each real number followed by a space, without exponent and with at most five
        /// decimals.
        /// </summary>
        internal static void ExitDrive(Stream stream, params double[] values)
        {
            for (int i = 0; i < values.Length; i++)
            {
                string text = values[i].ToString("0.#####", CultureInfo.InvariantCulture);
                BuildNode(stream, text == "-0" ? "0" : text);
                stream.WriteByte((byte)' ');
            }
        }
    }
}
