namespace Mivoza.Pdf.Graphics.Fonts.TrueType
{
    using System.Collections.Generic;
    using System.ComponentModel;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Encodings;

    /// <summary>
    /// Represents the Cmap Table encoding records described in the OpenType and Apple specification.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class EncodingRecord
    {
        /// <summary>
        /// Platform ID.
        /// </summary>
        public ushort PlatformID;

        /// <summary>
        /// Platform specific encoding ID.
        /// </summary>
        public ushort EncodingID;

        /// <summary>
        /// Offset byte of table.
        /// </summary>
        public int Offset;

        /// <summary>
        /// Language ID.
        /// </summary>
        public ushort Language;

        /// <summary>
        /// Format.
        /// </summary>
        public ushort Format;

        /// <summary>
        /// Font encoding  instance.
        /// </summary>
        public PdfFontEncoding Encoding;

        /// <summary>
        /// Encoding map. Key is a character code (single or double byte). Value is a character index.
        /// </summary>
        public Dictionary<char, int> EncodingMap = new Dictionary<char, int>();
    }

    /// <summary>
    /// Represents the CMAP Table.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class CmapTable
    {
        /// <summary>
        /// Table version.
        /// </summary>
        public double Version;

        /// <summary>
        /// Number of tables.
        /// </summary>
        public ushort NumTables;

        /// <summary>
        /// Encoding records.
        /// </summary>
        public EncodingRecord[] EncodingRecords;
    }
}
