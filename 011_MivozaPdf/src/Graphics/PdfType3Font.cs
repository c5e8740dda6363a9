/*
 * Builds a Type 3 font as a COS dictionary, with each property reading or writing its entry
 * directly. The constructor sets a 0–255 code range with 256 zero widths, an empty bounding box,
 * an identity matrix, an encoding that names each code by its two-digit hex value, and an empty
 * CharProcs dictionary. The glyph collection adds and removes glyph streams in CharProcs under
 * those same hex names. GetCharacterWidth combines Widths, FirstChar, LastChar and the font matrix
 * to size text.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents type 3 pdf font.
    /// </summary>
    public class PdfType3Font : PdfFont
    {
        private PdfType3GlyphCollection glyphs;

        #region Constructors

        /// <summary>
        /// Creates instance of PdfType3Font class.
        /// </summary>
        public PdfType3Font()
            : this("Unknown")
        {
        }

        /// <summary>
        /// Creates instance of PdfType3Font class.
        /// </summary>
        /// <param name="name">Font name.</param>
        public PdfType3Font(string name)
        {
            // A blank or whitespace-only name falls back to "Unknown"; any other name is stored
            // untrimmed.
            if (string.IsNullOrEmpty(name.Trim()))
            {
                name = "Unknown";
            }
            CosDictionary = new PdfCosDictionaryContainer();
            CosDictionary[PdfNames.Name] = new PdfCosName("/" + name);
            CosDictionary[PdfNames.Type] = PdfNames.Font;
            CosDictionary[PdfNames.Subtype] = PdfNames.Type3;
            CosDictionary[PdfNames.FirstChar] = new PdfCosNumber(0);
            CosDictionary[PdfNames.LastChar] = new PdfCosNumber(255);
            // 256 zero entries, one per code in the default 0–255 range.
            CosDictionary[PdfNames.Widths] = new PdfCosArray(new double[256]);

            FontBBox = new PdfStandardRectangle(0, 0, 0, 0);
            FontMatrix = new PdfMatrix(1, 0, 0, 1, 0, 0);
            // The encoding is built before CharProcs so that each code has a glyph name that a
            // CharProcs key can match.
            CosDictionary[PdfNames.Encoding] = CreateEncodingDictionary();
            CosDictionary[PdfNames.CharProcs] = new PdfCosDictionaryContainer();
            // Must run after CharProcs is set, because the collection looks up that dictionary
            // once in its constructor and keeps the reference.
            glyphs = new PdfType3GlyphCollection(this);
        }

        #endregion Constructors

        #region Properties

        /// <summary>
        /// Gets PdfType3GlyphCollection object.
        /// </summary>
        public PdfType3GlyphCollection Glyphs
        {
            get { return glyphs; }
        }

        /// <summary>
        /// Gets or sets the first mapping of character code to glyph. Default value is 0.
        /// </summary>
        public byte FirstChar
        {
            // A missing entry yields 0; the byte cast wraps stored values outside 0–255, for
            // example 256 becomes 0.
            get { return (byte)CosDictionary.GetKeyValueAsInteger(PdfNames.FirstChar, 0); }
            set { CosDictionary[PdfNames.FirstChar] = new PdfCosNumber(value); }
        }

        /// <summary>
        /// Gets or sets the last mapping of character code to glyph. Default value is 255.
        /// </summary>
        public byte LastChar
        {
            get { return (byte)CosDictionary.GetKeyValueAsInteger(PdfNames.LastChar, 255); }
            set { CosDictionary[PdfNames.LastChar] = new PdfCosNumber(value); }
        }

        /// <summary>
        /// Gets or sets widths of font glyphs.
        /// </summary>
        public double[] Widths
        {
            get
            {
                double[] widths = null;
                // Returns null when the entry is missing or is not an array.
                PdfCosArray widthsObject = CosDictionary[PdfNames.Widths] as PdfCosArray;

                if (widthsObject != null)
                {
                    widths = widthsObject.ReadArrayData();
                }

                return widths;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("Widths");

                CosDictionary[PdfNames.Widths] = new PdfCosArray(value);
            }
        }

        /// <summary>
        /// Gets or sets font bbox.
        /// </summary>
        public PdfStandardRectangle FontBBox
        {
            get
            {
                PdfStandardRectangle rectangle = null;
                PdfCosArray rectangleArrayObject = CosDictionary[PdfNames.FontBBox] as PdfCosArray;

                // Fewer than four numbers cannot form a rectangle, so null is returned.
                if (rectangleArrayObject != null && rectangleArrayObject.Length >= 4)
                {
                    rectangle = new PdfStandardRectangle(rectangleArrayObject);
                }

                return rectangle;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("FontBBox");

                CosDictionary[PdfNames.FontBBox] = value.CosArray;
            }
        }

        /// <summary>
        /// Gets or sets font matrix.
        /// </summary>
        public PdfMatrix FontMatrix
        {
            get
            {
                PdfMatrix fontMatrix = null;
                PdfCosArray fontMatrixArrayObject = CosDictionary[PdfNames.FontMatrix] as PdfCosArray;

                // A matrix needs six numbers, otherwise null is returned.
                if (fontMatrixArrayObject != null && fontMatrixArrayObject.Length >= 6)
                {
                    fontMatrix = new PdfMatrix(fontMatrixArrayObject.ReadArrayData());
                }

                return fontMatrix;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("FontMatrix");

                // Entries are written in the order M11, M12, M21, M22, TX, TY.
                CosDictionary[PdfNames.FontMatrix] = new PdfCosArray(new double[] { value.M11, value.M12, value.M21, value.M22, value.TX, value.TY });
            }
        }

        #endregion Properties

        #region Methods

        private PdfCosDictionaryContainer CreateEncodingDictionary()
        {
            PdfCosDictionaryContainer encoding = new PdfCosDictionaryContainer();
            encoding[PdfNames.Type] = PdfNames.Encoding;
            PdfCosArray differences = new PdfCosArray();
            // The leading 0 is the starting code, so the 256 names that follow map codes 0 to 255
            // in order.
            differences.Add(new PdfCosNumber(0));
            for (int i = 0; i < 256; i++)
            {
                // Two-digit lowercase hex: code 10 becomes "0a" and code 255 becomes "ff".
                string glyphName = i.ToString("x02");
                differences.Add(new PdfCosName("/" + glyphName));
            }
            encoding[PdfNames.Differences] = differences;
            return encoding;
        }

        #endregion Methods

        #region Internal

        internal override bool IsEmbedded
        {
            get { return true; }
        }

        internal override double Extra
        {
            // Extra and Height both resolve to the font size, so line height equals Size.
            get { return Size; }
        }

        internal override double Height
        {
            get { return Extra; }
        }

        internal override byte[] InternalEncodeString(string text)
        {
            // The escaped text is wrapped in parentheses as a literal string, then converted to
            // bytes with PdfDocEncoding.
            text = "(" + EscapeText(text) + ")";
            return PdfDocEncoding.Instance.GetBytes(text);
        }

        internal override double GetCharacterWidth(char character)
        {
            double result = 0;
            // The byte cast keeps only the low eight bits of the char. Widths is indexed from
            // FirstChar, so with FirstChar 32, 'A' (65) gives index 33.
            int index = (byte)character - FirstChar;

            // Codes below FirstChar or above LastChar keep a width of 0.
            if (index >= 0 && (byte)character <= LastChar)
            {
                double[] widths = Widths;
                // Guards against a Widths array shorter than the code range.
                if (index < widths.Length)
                {
                    result = widths[index];
                }

            }
            // Glyph units are scaled by the matrix's x scaling and then by 1000. For example, a
            // width of 500 under a scaling of 0.001 returns 500.
            PdfPoint transformed = FontMatrix.GetScaling();
            return result * transformed.X * 1000;
        }

        #endregion Internal
    }
}
