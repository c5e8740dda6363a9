namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Font name helpers.
    /// </summary>
    internal static class FontNameUtility
    {
        /// <summary>
        /// The font name without a subset tag ("ABCDEF+Arial" gives "Arial") and with its #xx
        /// escapes decoded.
        /// </summary>
        internal static string Normalize(string fontName)
        {
            int plus = fontName.IndexOf('+');
            if (plus == 6)
            {
                bool tag = true;
                for (int i = 0; i < 6; i++)
                {
                    tag &= fontName[i] >= 'A' && fontName[i] <= 'Z';
                }

                if (tag)
                {
                    fontName = fontName.Substring(7);
                }
            }

            return PdfSyntax.UnescapeName(fontName);
        }
    }
}
