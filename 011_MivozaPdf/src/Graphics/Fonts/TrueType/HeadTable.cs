namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;

    /// <summary>
    /// Contains information for entire font. Defined in the OpenType and Apple font specification.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class HeadTable
    {
        /// <summary>
        /// Table version number.
        /// </summary>
        public double Version;

        /// <summary>
        /// Font revision number.
        /// </summary>
        public double FontRevision;

        /// <summary>
        /// Font header bit mask.
        /// </summary>
        public ushort Flags;

        /// <summary>
        /// Used units per em.
        /// </summary>
        public ushort UnitsPerEm;

        /// <summary>
        /// First part of international date created.
        /// </summary>
        public int Created1;

        /// <summary>
        /// Second part of international date created.
        /// </summary>
        public int Created2;

        /// <summary>
        /// First part of international date modified.
        /// </summary>
        public int Modified1;

        /// <summary>
        /// Second part of international date modified.
        /// </summary>
        public int Modified2;

        /// <summary>
        /// X min, Y min, X max and Y max bboundaries.
        /// </summary>
        public double[] Bounds;

        /// <summary>
        /// Macintosh style mask.
        /// </summary>
        public ushort MacStyle;

        /// <summary>
        /// Font direction hint.
        /// </summary>
        public short FontDirection;

        /// <summary>
        /// Loca index to loc format.
        /// </summary>
        public int IndexToLocFormat;

        /// <summary>
        /// Glyph data format.
        /// </summary>
        public int GlyphDataFormat;
    }
}
