namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;

    /// <summary>
    /// Represents a composite glyph describing part of a composed gyph.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class CompositeGlyph
    {
        /// <summary>
        /// Flags.
        /// </summary>
        public int Flags;

        /// <summary>
        /// Glyph index.
        /// </summary>
        public int GlyphIndex;

        /// <summary>
        /// Argument 1.
        /// </summary>
        public int Argument1;

        /// <summary>
        /// Argument 2.
        /// </summary>
        public int Argument2;

        /// <summary>
        /// X scaling.
        /// </summary>
        public double XScale;

        /// <summary>
        /// Y scaling.
        /// </summary>
        public double YScale;

        /// <summary>
        /// Scale01
        /// </summary>
        public double Scale01;

        /// <summary>
        /// Scale10
        /// </summary>
        public double Scale10;
    }

    /// <summary>
    /// Represents the OpenType and Apple font specification Glyf table (Glyph data).
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class GlyfTable
    {
        /// <summary>
        /// The number of contours in this character. If this is positive, the number represents a single glyph; if negative, this is a composite glyph.
        /// </summary>
        public int NumberOfContours;

        /// <summary>
        /// Minimum X for coordinate data.
        /// </summary>
        public int XMin;

        /// <summary>
        /// Minimum Y for coordinate data.
        /// </summary>
        public int YMin;

        /// <summary>
        /// Maximum X for coordinate data.
        /// </summary>
        public int XMax;

        /// <summary>
        /// Maximum Y for coordinate data.
        /// </summary>
        public int YMax;

        /// <summary>
        /// Array of point indices for the end point of each contour, in increasing numeric order.
        /// </summary>
        public ushort[] EndPtsOfContours;

        /// <summary>
        /// An array of bytes defining the points in the outline.  Totally unpacked and expanded to an array of 16-bit words.
        /// </summary>
        public PdfPoint[] Points;

        /// <summary>
        /// An array of flag bytes.  Unpacked.
        /// </summary>
        public byte[] Flags;

        /// <summary>
        /// An array of composite glyphs.
        /// </summary>
        public CompositeGlyph[] Composites;

        /// <summary>
        /// Returns a string that represents the GlyfTable.
        /// </summary>
        /// <returns>A strng that represents the GlyfTable.</returns>
        public override string ToString()
        {
            return base.ToString();
        }
    }
}
