namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core.Encodings;

    /// <summary>
    /// The byte encoding of content-stream text that is written as codes: each character below 256
    /// is the byte of the same value (ISO 8859-1).
    /// </summary>
    internal static class FontEncodings
    {
        internal static readonly PdfEncoding Default = new PdfEncoding(Latin1());

        private static char[] Latin1()
        {
            char[] table = new char[256];
            for (int i = 0; i < 256; i++)
            {
                table[i] = (char)i;
            }

            return table;
        }
    }
}
