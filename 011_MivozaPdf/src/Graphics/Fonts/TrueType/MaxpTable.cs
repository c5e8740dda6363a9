namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;

    /// <summary>
    /// The required MAXP table establishes the memory requirements for this font’s data. Defined in the OpenType and Apple font specifications.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class MaxpTable
    {
        /// <summary>
        /// Table version number.
        /// </summary>
        public double Version;

        /// <summary>
        /// The number of glyphs in the font.
        /// </summary>
        public uint NumGlyphs;
    }
}
