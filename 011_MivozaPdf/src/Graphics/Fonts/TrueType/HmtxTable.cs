namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;

    /// <summary>
    /// Contains information for rendering and placing glyphs of a TrueType font (OpenType and Apple specification).
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class HmtxTable
    {
        /// <summary>
        /// Glyph widths.
        /// </summary>
        public ushort[] Widths;

        /// <summary>
        /// Glypth advance widths.
        /// </summary>
        public ushort[] AdvanceWidth;

        /// <summary>
        /// Glyph left side bearings.
        /// </summary>
        public short[] LeftSideBearing;
    }
}
