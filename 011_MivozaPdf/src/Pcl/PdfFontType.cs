namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// The kind of font text needs, by the script TextLayoutHelper.ClassifyScript finds in it: Latin-1 text
    /// (0) a TrueType replacement of a standard font, other text (1) the font as it is, Hangul (2)
    /// a Korean, CJK ideographs (3) a Chinese and kana (4) a Japanese CID font.
    /// </summary>
    internal enum PdfFontType
    {
        Type1 = 0,
        Type3 = 1,
        TypeCIDFontType0 = 2,
        TypeCIDFontType2 = 3,
        TypeCIDFontType0_Kozmin = 4
    }
}
