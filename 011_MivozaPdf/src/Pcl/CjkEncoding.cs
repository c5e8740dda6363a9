namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core.Encodings;

    /// <summary>
    /// Encoding of the CJK standard fonts, whose UCS-2 CMaps (UniJIS-UCS2-H and the others of
    /// CjkFontTables) take text as two-byte Unicode codes written by the font itself; the
    /// single-byte table maps codes 0 to 255 to U+0000 to U+00FF.
    /// </summary>
    internal class CjkEncoding : PdfEncoding
    {
        internal CjkEncoding()
            : base(Latin1())
        {
        }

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
