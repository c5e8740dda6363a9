namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;

    /// <summary>
    /// Represents the Post table in TrueType font (OpenType and Apple specification).
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class PostTable
    {
        /// <summary>
        /// 0x00010000 for version 1.0, 0x00020000 for version 2.0, 0x00025000 for version 2.5 (deprecated).
        /// 0x00030000 for version 3.
        /// </summary>
        public double Version;

        /// <summary>
        /// Italic angle in degrees.
        /// </summary>
        public double ItalicAngle;

        /// <summary>
        /// Suggested values for the underline position (negative values are below the baseline).
        /// </summary>
        public int UnderlinePosition;

        /// <summary>
        /// Suggested values for the underline thickness.
        /// </summary>
        public int UnderlineThickness;

        /// <summary>
        /// Is font fixed pitch. Flag.
        /// </summary>
        public uint IsFixedPitch;

        /// <summary>
        /// Array of various glyph names.
        /// </summary>
        public string[] GlyphNames;
    }
}
