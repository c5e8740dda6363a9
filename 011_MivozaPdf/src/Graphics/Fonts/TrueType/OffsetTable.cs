namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;

    /// <summary>
    /// Represents the table directory in the TrueType font file.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class OffsetTable
    {
        /// <summary>
        /// A tag to indicate the version of the font file.
        /// </summary>
        public double SfntVersion;

        /// <summary>
        /// Number of tables.
        /// </summary>
        public ushort NumTables;

        /// <summary>
        /// (Maximum power of 2 ≤ numTables)×16.
        /// </summary>
        public ushort SearchRange;

        /// <summary>
        /// Log2(maximum power of 2 ≤ numTables).
        /// </summary>
        public ushort EntryRange;

        /// <summary>
        /// NumTables×16-searchRange.
        /// </summary>
        public ushort RangeShift;
    }
}
