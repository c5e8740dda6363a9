namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.ComponentModel;

    /// <summary>
    /// Contains information for rendering and placing glyphs in a TrueType font (OpenType and Apple specification).
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class HheaTable
    {
        /// <summary>
        ///  Table version. A value of 0x00010000 represents 1.0 version.
        /// </summary>
        public uint Version;

        /// <summary>
        /// Ascender height.
        /// </summary>
        public int Ascender;

        /// <summary>
        /// Descender height.
        /// </summary>
        public int Descender;

        /// <summary>
        /// Line gap.
        /// </summary>
        public int LineGap;

        /// <summary>
        /// Maximum advance width.
        /// </summary>
        public int AdvanceWidthMax;

        /// <summary>
        /// Minimum left side bearing.
        /// </summary>
        public int MinLeftSideBearing;

        /// <summary>
        /// Minimum right side bearing.
        /// </summary>
        public int MinRightSideBearing;

        /// <summary>
        /// Maximum extent.
        /// </summary>
        public int XMaxExtent;

        /// <summary>
        /// Caret slope rise.
        /// </summary>
        public int CaretSlopRise;

        /// <summary>
        /// Caret slope run.
        /// </summary>
        public int CaretSlopRun;

        /// <summary>
        /// Caret offset.
        /// </summary>
        public int CaretOffset;

        /// <summary>
        /// Metric data format.
        /// </summary>
        public int MetricDataFormat;

        /// <summary>
        /// Number of horizontal metrics.
        /// </summary>
        public int NumberOfHMetrics;
    }
}
