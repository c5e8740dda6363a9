namespace Mivoza.Pdf.Graphics
{
    using System;
    using System.IO;
    using Mivoza.Pdf;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Encodings;
    using Mivoza.Pdf.Pcl;

    /// <summary>
    /// Represents the Type 1 PDF font.
    /// </summary>
    public class PdfType1Font : PdfFont
    {
        private double[] widths;

        /// <summary>
        /// Initializes a new instance of the PdfType1Font class.
        /// </summary>
        /// <param name="metricsStream">AFM or PFM stream containing font metrics.</param>
        /// <param name="isAfm">Indicates whether this is AFM stream or not. true for AFM stream and false for PFM stream.</param>
        /// <param name="fontStream">Stream containing font data; null for 14 standard fonts.</param>
        /// <param name="size">Font size.</param>
        /// <param name="embed">Flag indicating whether to embed font or not.</param>
        internal PdfType1Font(Stream metricsStream, bool isAfm, Stream fontStream, double size, bool embed)
        {
            this.Size = size;

            Type1FontMetrics metrics;
            if (isAfm)
            {
                metrics = AfmReader.Read(metricsStream);
            }
            else
            {
                PfmReader pfmReader = new PfmReader(string.Empty);
                metrics = pfmReader.Read(metricsStream);
            }

            this.CosDictionary = this.CreateFontDictionary(metrics, embed ? fontStream : null);
            this.encoding = PdfDocEncoding.Instance;
            this.ReadFontMetrics();
        }

        /// <summary>
        /// Iniitializes a new instance of the PdfType1Font class with existing PDF type 1 font dictionary.
        /// </summary>
        /// <param name="dictionary">Pdf type 1 font dictionary.</param>
        internal PdfType1Font(PdfCosDictionary dictionary)
        {
            this.CosDictionary = dictionary;

            PdfCosArray pdfCosArray = dictionary[PdfNames.Widths] as PdfCosArray;
            if (pdfCosArray != null)
            {
                double[] widthsArray = pdfCosArray.ReadArrayData();
                int firstChar = dictionary.GetKeyValueAsInteger("/FirstChar", 0);
                int lastChar = dictionary.GetKeyValueAsInteger("/LastChar", 255);
                this.widths = new double[256];
                for (int ii = firstChar; ii <= lastChar; ii++)
                {
                    this.widths[ii] = widthsArray[ii - firstChar];
                }
            }

            this.encoding = PdfEncoding.FromEncodingEntry(dictionary[PdfNames.Encoding]);
            this.ReadFontMetrics();
        }

        /// <summary>
        /// Creates a new instance of the PdfType1Font class based on AFM and PFM metrics.
        /// </summary>
        /// <param name="metricsStream">AFM stream containing font metrics.</param>
        /// <param name="fontStream">Stream containing font data; null for 14 standard fonts.</param>
        /// <param name="size">Font size.</param>
        /// <param name="embed">Flag indicating whether to embed font or not.</param>
        /// <returns>New instance of the PdfType1Font class.</returns>
        public static PdfType1Font CreateWithAfmMetrics(Stream metricsStream, Stream fontStream, double size, bool embed)
        {
            return new PdfType1Font(metricsStream, true, fontStream, size, embed);
        }

        /// <summary>
        /// Creates a new instance of the PdfType1Font class based on AFM and PFM metrics.
        /// </summary>
        /// <param name="metricsStream">PFM stream containing font metrics.</param>
        /// <param name="fontStream">Stream containing font data; null for 14 standard fonts.</param>
        /// <param name="size">Font size.</param>
        /// <param name="embed">Flag indicating whether to embed font or not.</param>
        /// <returns>New instance of the PdfType1Font class.</returns>
        public static PdfType1Font CreateWithPfmMetrics(Stream metricsStream, Stream fontStream, double size, bool embed)
        {
            return new PdfType1Font(metricsStream, false, fontStream, size, embed);
        }

        private PdfCosDictionaryContainer CreateFontDictionary(Type1FontMetrics metrics, Stream fontStream)
        {
            this.widths = new double[256];
            for (int ii = 0; ii < 256; ii++)
            {
                if (metrics.Widths.ContainsKey(ii))
                {
                    this.widths[ii] = metrics.Widths[ii];
                }
                else
                {
                    this.widths[ii] = metrics.SpaceWidth;
                }
            }

            // build FontDescriptor dictionary
            PdfCosDictionaryContainer fontDescriptorDictionary = new PdfCosDictionaryContainer();
            fontDescriptorDictionary[PdfNames.Type] = PdfNames.FontDescriptor;
            fontDescriptorDictionary[PdfNames.FontName] = new PdfCosName("/" + PdfSyntax.EscapeName(metrics.FontName));
            fontDescriptorDictionary[PdfNames.CapHeight] = new PdfCosNumber(metrics.CapHeight);
            fontDescriptorDictionary[PdfNames.Ascent] = new PdfCosNumber(metrics.Ascender);
            fontDescriptorDictionary[PdfNames.Descent] = new PdfCosNumber(metrics.Descender);
            fontDescriptorDictionary[PdfNames.ItalicAngle] = new PdfCosNumber(metrics.ItalicAngle);
            fontDescriptorDictionary[PdfNames.StemV] = new PdfCosNumber(metrics.StdVW);
            fontDescriptorDictionary[PdfNames.FontBBox] = new PdfCosArray(metrics.FontBBox);
            fontDescriptorDictionary[PdfNames.Flags] = new PdfCosNumber(metrics.Flags);

            if (fontStream != null)
            {
                int[] length;
                PdfBlockStream pfbStream = PfbReader.Read(fontStream, out length);
                PdfCosStream fontFileStream = new PdfCosStream();
                fontFileStream.InternalStream = StreamFilters.FlateEncode(pfbStream);
                pfbStream.Dispose();
                pfbStream = null;

                fontFileStream[PdfNames.Filter] = PdfNames.FlateDecode;
                fontFileStream[PdfNames.Length1] = new PdfCosNumber(length[0]);
                fontFileStream[PdfNames.Length2] = new PdfCosNumber(length[1]);
                fontFileStream[PdfNames.Length3] = new PdfCosNumber(length[2]);
                fontDescriptorDictionary[PdfNames.FontFile] = fontFileStream;
            }

            PdfCosDictionaryContainer fontDictionary = new PdfCosDictionaryContainer();
            fontDictionary[PdfNames.Type] = PdfNames.Font;
            fontDictionary[PdfNames.Subtype] = PdfNames.Type1;
            fontDictionary[PdfNames.BaseFont] = new PdfCosName("/" + PdfSyntax.EscapeName(metrics.FontName));
            fontDictionary[PdfNames.Name] = new PdfCosName("/" + PdfSyntax.EscapeName(metrics.FontName));
            fontDictionary[PdfNames.Encoding] = PdfNames.WinAnsiEncoding;
            fontDictionary[PdfNames.FirstChar] = new PdfCosNumber(0);
            fontDictionary[PdfNames.LastChar] = new PdfCosNumber(255);
            PdfCosArray widthsArray = new PdfCosArray(this.widths);
            fontDictionary[PdfNames.Widths] = widthsArray;
            fontDictionary[PdfNames.FontDescriptor] = fontDescriptorDictionary;
            return fontDictionary;
        }

        private void ReadFontMetrics()
        {
            PdfCosDictionary fontDescriptor = this.CosDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;
            if (fontDescriptor != null)
            {
                string name = PdfSyntax.UnescapeName(fontDescriptor.GetKeyValueAsString("/FontName", "/").Substring(1));

                PdfCosArray bboxarr = fontDescriptor[PdfNames.FontBBox] as PdfCosArray;
                if (bboxarr == null)
                {
                    bboxarr = new PdfCosArray(new double[4]);
                }

                double ascent = fontDescriptor.GetKeyValueAsNumber("/Ascent", default(double));
                double descent = fontDescriptor.GetKeyValueAsNumber("/Descent", default(double));
                double leading = fontDescriptor.GetKeyValueAsNumber("/Leading", default(double));
                double capHeight = fontDescriptor.GetKeyValueAsNumber("/CapHeight", default(double));
                double Xheight = fontDescriptor.GetKeyValueAsNumber("/XHeight", default(double));
                double stemV = fontDescriptor.GetKeyValueAsNumber("/StemV", default(double));
                double stemH = fontDescriptor.GetKeyValueAsNumber("/StemH", default(double));
                double averageWidth = fontDescriptor.GetKeyValueAsNumber("/AvgWidth", default(double));
                double maxWidth = fontDescriptor.GetKeyValueAsNumber("/MaxWidth", default(double));
                this.fontMetrics = new PdfFontMetrics(name, ascent, descent, leading, capHeight, Xheight, stemV, stemH, averageWidth, maxWidth, bboxarr.ReadArrayData());
            }
        }

        internal override double Extra
        {
            get
            {
                // 750 is default glyph height of a 14 default font
                double capHeight = 750;

                PdfCosDictionary fontDescriptor = this.CosDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;
                if (fontDescriptor != null)
                {
                    capHeight = fontDescriptor.GetKeyValueAsNumber("/CapHeight", -1);
                    if (capHeight < 0) // if CapHeight is missing or undefined
                    {
                        capHeight = fontDescriptor.GetKeyValueAsNumber("/Ascent", -1); // use ascent instead
                        if (capHeight < 0) // if both CapHeight and Ascent are missing or undefined
                        {
                            capHeight = 750; // use default value, 750 in this case, see PDF Reference 1.7, page 417
                        }
                    }
                }

                return (this.Size * capHeight) / 1000;
            }
        }

        internal override double Height
        {
            get
            {
                // Type1 font package has size of 1000 * 1
                return this.Size;
            }
        }

        internal override bool IsEmbedded
        {
            get
            {
                return true;
            }
        }

        internal override byte[] InternalEncodeString(string logID)
        {
            logID = "(" + this.EscapeText(logID) + ")";
            byte[] result = this.encoding.GetBytes(logID);
            return result;
        }

        internal override double GetCharacterWidth(char logID)
        {
            byte[] bytes = PdfDocEncoding.Instance.GetBytes(logID.ToString());
            double result = 0;

            if (this.widths != null && bytes[0] < this.widths.Length)
            {
                result = this.widths[bytes[0]];
            }

            return result;
        }
    }
}
