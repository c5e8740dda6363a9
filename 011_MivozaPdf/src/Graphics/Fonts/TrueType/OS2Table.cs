namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;
    using Mivoza.Pdf.Core;

    /// <summary>
    /// Contains information required for TrueType fonts on Windows (OpenType and Apple specification).
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class OS2Table
    {
        /// <summary>
        /// Average weighted escapement - the nominal width of lowercase letters and space.
        /// </summary>
        public short AvgCharWidth;

        /// <summary>
        /// Weight class of the font 100..900.
        /// </summary>
        public int WeightClass;

        /// <summary>
        /// Width class of the font - relative change from the normal aspect ratio (width/height ratio) as specified by the font designer for the glyphs in the font. 1..9.
        /// </summary>
        public int WidthClass;

        /// <summary>
        /// Type flags.
        /// </summary>
        public short Type;

        /// <summary>
        /// Subscript X size.
        /// </summary>
        public short SubscriptXSize;

        /// <summary>
        /// Subscript Y size.
        /// </summary>
        public short SubscriptYSize;

        /// <summary>
        /// Subscript X offset.
        /// </summary>
        public short SubscriptXOffset;

        /// <summary>
        /// Subscript Y offset.
        /// </summary>
        public short SubscriptYOffset;

        /// <summary>
        /// Superscript X size.
        /// </summary>
        public short SuperscriptXSize;

        /// <summary>
        /// Superscript Y size.
        /// </summary>
        public short SuperscriptYSize;

        /// <summary>
        /// Superscript X offset.
        /// </summary>
        public short SuperscriptXOffset;

        /// <summary>
        /// Superscript Y offset.
        /// </summary>
        public short SuperscriptYOffset;

        /// <summary>
        /// Strikeout size.
        /// </summary>
        public short StrikeoutSize;

        /// <summary>
        /// Strikeout position.
        /// </summary>
        public short StrikeoutPosition;

        /// <summary>
        /// Font family class.
        /// </summary>
        public short FamilyClass;

        /// <summary>
        /// 10 byte series of numbers used to describe the visual characteristics of a given typeface.
        /// </summary>
        public byte[] Panose;

        /// <summary>
        /// Vendor ID.
        /// </summary>
        public byte[] VendorID;

        /// <summary>
        /// Font selection flags.
        /// </summary>
        public int Selection;

        /// <summary>
        /// First unicode character index.
        /// </summary>
        public int FirstCharIndex;

        /// <summary>
        /// Last Unicode character index.
        /// </summary>
        public int LastCharIndex;

        /// <summary>
        /// Typographic ascender.
        /// </summary>
        public short TypoAscender;

        /// <summary>
        /// Typographic descender.
        /// </summary>
        public short TypoDescender;

        /// <summary>
        /// Typographic line gap.
        /// </summary>
        public short TypoLineGap;

        /// <summary>
        /// Typographic leading.
        /// </summary>
        public short TypoLeading;

        /// <summary>
        /// Windows ascender.
        /// </summary>
        public int WinAscent;

        /// <summary>
        /// Windows descender.
        /// </summary>
        public int WinDescent;

        /// <summary>
        /// Code page range.
        /// </summary>
        public int CodePageRange1;

        /// <summary>
        /// Code page range.
        /// </summary>
        public int CodePageRange2;

        /// <summary>
        /// XHeight in 1..2048 units.
        /// </summary>
        public int XHeight;

        /// <summary>
        /// CapHeight in 1..2048 units.
        /// </summary>
        public int CapHeight;
    }
}
