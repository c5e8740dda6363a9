namespace Mivoza.Pdf.Graphics
{
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Encodings;

    /// <summary>
    /// Represents a Type0 Font.
    /// </summary>
    public class PdfUnicodeTrueTypeFont : PdfTrueTypeFont
    {
        /// <summary>
        /// A constructor used by the PdfDocument when tries to retrieve a  font object from the existing Pdf file.
        /// </summary>
        /// <param name="dictionary">A dictionary that stores font definitions.</param>
        /// <param name="exists">A flag that indicates whether this font instance was created from 14 fonts builtin Pdf document or not.</param>
        internal PdfUnicodeTrueTypeFont(PdfCosDictionary dictionary, bool exists) : base(dictionary, exists)
        {
        }

        /// <summary>
        /// Creates a new instance of the PdfUnicodeTrueTypeFont class for chinese text.
        /// </summary>
        /// <param name="stream">The TrueType font stream. This stream should stay open while this font object is used.  The caller is responsible to close the stream after document is closed.</param>
        /// <param name="size">The font size.</param>
        /// <param name="embed">If true the font is embeded; if false the font is not embeded.</param>
        public PdfUnicodeTrueTypeFont(Stream stream, double size, bool embed) : base(stream, size, embed, true)
        {
        }

        /// <summary>
        /// Creates a new instance of the PdfUnicodeTrueTypeFont class for chinese text.
        /// </summary>
        /// <param name="stream">The TrueType font stream. This stream should stay open while this font object is used.  The caller is responsible to close the stream after document is closed.</param>
        /// <param name="size">The font size.</param>
        /// <param name="index">The font index in the true type Font Collection. Set to -1 if the stream is not a Font Collection.</param>
        /// <param name="embed">If true the font is embeded; if false the font is not embeded.</param>
        public PdfUnicodeTrueTypeFont(Stream stream, int index, double size, bool embed) : base(stream, index, size, embed, true)
        {
        }

        /// <summary>
        /// Creates a new instance of the PdfUnicodeTrueTypeFont class for chinese text.
        /// </summary>
        /// <param name="font">Font to copy from.</param>
        public PdfUnicodeTrueTypeFont(PdfUnicodeTrueTypeFont font) : base(font)
        {
        }

        /// <summary>
        /// Creates a new instance of the PdfUnicodeTrueTypeFont class for chinese text.
        /// </summary>
        /// <param name="font">Font to copy from.</param>
        /// <param name="size">New font size.</param>
        public PdfUnicodeTrueTypeFont(PdfUnicodeTrueTypeFont font, double size) : this(font)
        {
            this.Size = size;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the text rendered with this font can be copied into clipbboard or save as text. default is false.
        /// </summary>
        public bool EnableTextCopy
        {
            get
            {
                return this.enableTextCopy;
            }

            set
            {
                this.enableTextCopy = value;
            }
        }
    }
}
