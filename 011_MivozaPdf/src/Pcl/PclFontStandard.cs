/*
 * Font for the CJK faces listed in CjkFontTables. It either builds a Type0 dictionary with one
 * CIDFontType2 descendant from those tables, or it wraps a loaded Type0 dictionary. Each
 * constructor sets CosDictionary first and then calls ParseFontConfigurationDictionary, which
 * reads metrics from the descendant's descriptor; setting a new StandardFontFace repeats both
 * steps. Widths are fixed per code range, and text is written as hex strings with two bytes per
 * UTF-16 unit, which both line fitting and justified spacing build on.
 */
using System;
using System.Linq;
using System.Text;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Pcl
{
    internal class PclFontStandard : PdfFont
    {
        /// <summary>
        /// Index into CjkFontTables. BaseFontNames is read at the index itself and every other
        /// table at index / 4, so faces 4 to 7 share row 1 of the metrics, widths and encodings.
        /// </summary>
        private EditorContext fontFace;

        /// <summary>
        /// Initializes a new instance of <c>PclFontStandard</c> class.
        /// </summary>
        internal PclFontStandard(PdfStandardFontFace fontFace, double fontSize)
        {            
            // PdfStandardFontFace values are offset by 100 from EditorContext.
            int fontId = (int)fontFace;
            this.fontFace = (EditorContext)(fontId - 100);
            this.Size = fontSize;            
            this.CosDictionary = CreatePclDictionary();
            this.ParseFontConfigurationDictionary();
        }

        /// <summary>
        /// Initializes a new instance of <c>PclFontStandard</c> class.
        /// </summary>
        internal PclFontStandard(EditorContext fontFace, double fontSize)
        {
            this.fontFace = fontFace;
            this.Size = fontSize;
            this.CosDictionary = CreatePclDictionary();
            this.ParseFontConfigurationDictionary();
        }

        /// <summary>
        /// Initializes a new instance of <c>PclFontStandard</c> class.
        /// </summary>
        internal PclFontStandard(PdfCosDictionary fontCosDictionary)
        {
            // fontFace and Size keep their default value of zero until they are set, so Extra
            // reads table row 0 in that case.
            this.CosDictionary = fontCosDictionary;
            this.ParseFontConfigurationDictionary();
        }
        
        /// <summary>
        /// Gets or sets the base font face.
        /// </summary>
        internal EditorContext StandardFontFace
        {
            get
            {
                return this.fontFace;
            }

            set
            {
                if (value != this.fontFace)
                {
                    this.fontFace = value;
                    // Changing the face rebuilds the whole font dictionary and reparses the metrics.
                    this.CosDictionary = this.CreatePclDictionary();
                    this.ParseFontConfigurationDictionary();
                }
            }
        }

        internal override double GetCharacterWidth(char character)
        {
            return ComputeCharacterWidth(character);
        }

        /// <summary>
        /// Calculates the character width.
        /// </summary>
        /// <param name="character">The character.</param>
        /// <returns>The character width.</returns>
        internal double ComputeCharacterWidth(char character)
        {
            // Codes below 256 take half an em (500 units) and all other codes a full em, which
            // matches the /DW 1000 written by CreatePclDictionary. At Size 12, "A" measures 6
            // points and an ideograph 12.
            if (character < 256)
                return 500;

            return 1000;
        }

        /// <summary>
        /// Works character by character and uses GetCharacterWidth directly. The bold-italic margin
        /// is therefore not added, the layout options are not consulted, and the result is never
        /// negative.
        /// </summary>
        protected internal override int GetFittedTextLength(string text, double width, PdfStringLayoutOptions slo)
        {
            const string delimiterCharacters = " \r\n";

            int size = text.Length;
            int counter = 0;
            int start = 0;
            int end = -1;
            int sSpacePos = 0;
            double lineWidth = 0;
            int wordsPerLine = 0;
            // Stops at the first line break or at the first character that would overflow; the
            // overflowing character is not counted.
            while (counter < size)
            {
                // Until a space is seen, start follows counter, so text without spaces (CJK) breaks
                // at the overflowing character; after one, start stays at the last space seen.
                if (sSpacePos == 0)
                    start = counter;
                if (text[counter] == ' ')
                    sSpacePos = start = counter;
                
                if (text[counter] == '\r' || text[counter] == '\n')
                {
                    end = counter;
                    break;
                }

                var charWidth = this.GetCharacterWidth(text[counter]) * this.Size / 1000.0; 
                if (lineWidth + charWidth > width)
                {
                    break;
                }
                else
                {
                    lineWidth += charWidth;
                    counter++;
                }
            }
            
            // A stop at a line break returns its index plus one, so the break is kept. For "\r\n",
            // only the \r is included.
            if (end == counter)
            {
                wordsPerLine = end + 1;
            }
            else if (start == counter || counter == size)
            {
                // Reached when all the text fits, when the stop falls on a space, or when no space
                // was seen: the result is the number of characters that fit. Example: Size 10 (5
                // points per Latin character), width 28 and "ab cd ef". The space at index 5 would
                // reach 30, so 5 is returned and the space is left out.
                wordsPerLine = counter;
            }
            else if (start == 0)
            {
                if (sSpacePos == 0)
                {
                    var pos = text.IndexOfAny(delimiterCharacters.ToCharArray(), sSpacePos);
                    if (pos == -1)
                        wordsPerLine = text.Length;
                    else
                        wordsPerLine = pos + 1;
                }
                else
                {
                    wordsPerLine = sSpacePos + 1;
                }
            }
            else
            {
                // start is the last space before the break, so this branch keeps the text up to
                // and including that space.
                wordsPerLine = start + 1;
            }

            // With width 32, the same text fits through "ab cd " and stops at the e. start remains
            // at the space at index 5, so the last branch returns 6.
            return wordsPerLine;
        }
       
        internal override byte[] InternalEncodeString(string text)
        {
            // Each UTF-16 unit becomes four uppercase hex digits, high byte first, inside angle
            // brackets. "A" gives "<0041>", and EncodeString strips the brackets. A character
            // outside the Basic Multilingual Plane is written as two surrogate units.
            StringBuilder sb = new StringBuilder("<");
            for (int i = 0; i < text.Length; i++)
            {
                int code = (int)text[i];
                sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0:X02}{1:X02}", (code >> 8) & 0xFF, code & 0xFF);
            }

            sb.Append(">");

            byte[] bytes = FontEncodings.Default.GetBytes(sb.ToString());
            
            return bytes;
        }

        /// <summary>
        /// Hex strings need no escaping, so the width is measured on the raw text. Example at Size
        /// 10: "a b" measures 15 points, so a target of 25 with one space gives 1000 × 10 / 1 / 10
        /// = 1000.
        /// </summary>
        internal override byte[] InsertText(string text, double spacing)
        {
            byte[] bytes = null;
            int spaceCounter = 0;
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == ' ')
                    spaceCounter++;
            }

            string spaceValue = "";
            if (spaceCounter > 0)
            {
                spacing = 1000.0 * (spacing - GetTextWidth(text)) / spaceCounter / Size;
                // The adjustment goes in as ">-N<" just before each space's code, closing one hex
                // string and opening the next, so "a b" becomes "<0061>-1000<00200062>". Without
                // spaces it stays empty and the text is a single hex string.
                spaceValue = string.Format(System.Globalization.CultureInfo.InvariantCulture, ">-{0:0.######}<", spacing);
            }

            StringBuilder sb = new StringBuilder("<");
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == ' ')
                    sb.Append(spaceValue);

                int code = (int)text[i];
                sb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0:X02}{1:X02}", (code >> 8) & 0xFF, code & 0xFF);
            }
            
            sb.Append(">");

            bytes = FontEncodings.Default.GetBytes(sb.ToString());
            return bytes;
        }
        
        /// <summary>
        /// Builds three nested levels. A Type0 font's /DescendantFonts holds one CIDFontType2 font,
        /// whose /FontDescriptor carries the metrics and a /Style dictionary with /Panose. One
        /// BaseFontNames entry serves as /FontName and as both /BaseFont values.
        /// </summary>
        private PdfCosDictionaryContainer CreatePclDictionary()
        {
            int fontFaceIndex = (int)this.fontFace;
            int fontFaceIndexBy4 = fontFaceIndex / 4;

            #region PdfCosDictionary
            PdfCosDictionary style = new PdfCosDictionary();
            style[PdfNames.Panose] = new PdfCosString(CjkFontTables.CidSystemInfos[fontFaceIndexBy4][3]);            
            #endregion

            #region PdfCosDictionary
            PdfCosDictionaryContainer fontDescriptor = new PdfCosDictionaryContainer();
            fontDescriptor[PdfNames.Type] = PdfNames.FontDescriptor;
            fontDescriptor[PdfNames.FontName] = new PdfCosName(CjkFontTables.BaseFontNames[fontFaceIndex]);
            fontDescriptor[PdfNames.Flags] = new PdfCosNumber(CjkFontTables.Flags[fontFaceIndexBy4]);
            // /FontBBox, /W and /Supplement are stored as RawText holding preformatted text.
            // ParseFontConfigurationDictionary parses the box back out of that text.
            fontDescriptor[PdfNames.FontBBox] = new RawText(CjkFontTables.FontBBoxes[fontFaceIndexBy4]);
            // DescriptorMetrics rows are positional: entries 0 to 10 are ItalicAngle, Ascent,
            // Descent, Leading, CapHeight, XHeight, StemV, StemH, AvgWidth, MaxWidth and
            // MissingWidth.
            fontDescriptor[PdfNames.ItalicAngle] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][0]);
            fontDescriptor[PdfNames.Ascent] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][1]);
            fontDescriptor[PdfNames.Descent] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][2]);
            fontDescriptor[PdfNames.Leading] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][3]);
            fontDescriptor[PdfNames.CapHeight] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][4]);
            fontDescriptor[PdfNames.XHeight] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][5]);
            fontDescriptor[PdfNames.StemV] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][6]);
            fontDescriptor[PdfNames.StemH] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][7]);
            fontDescriptor[PdfNames.AvgWidth] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][8]);
            fontDescriptor[PdfNames.MaxWidth] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][9]);
            fontDescriptor[PdfNames.MissingWidth] = new PdfCosNumber(CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][10]);
            fontDescriptor[PdfNames.Style] = style;
            #endregion

            #region PdfCosDictionary
            PdfCosDictionary cidSystemInfo = new PdfCosDictionary();
            cidSystemInfo[PdfNames.Registry] = new PdfCosString(CjkFontTables.CidSystemInfos[fontFaceIndexBy4][0]);
            cidSystemInfo[PdfNames.Ordering] = new PdfCosString(CjkFontTables.CidSystemInfos[fontFaceIndexBy4][1]);
            cidSystemInfo[PdfNames.Supplement] = new RawText(CjkFontTables.CidSystemInfos[fontFaceIndexBy4][2]);
            PdfCosDictionaryContainer font = new PdfCosDictionaryContainer();
            font[PdfNames.Type] = PdfNames.Font;
            font[PdfNames.Subtype] = PdfNames.CIDFontType2;
            font[PdfNames.BaseFont] = new PdfCosName(CjkFontTables.BaseFontNames[fontFaceIndex]);
            font[PdfNames.CIDSystemInfo] = cidSystemInfo;
            font[PdfNames.FontDescriptor] = fontDescriptor;
            font[PdfNames.W] = new RawText(CjkFontTables.Widths[fontFaceIndexBy4]);
            font[PdfNames.DW] = new PdfCosNumber(1000.0);
            #endregion

            #region PdfCosDictionary
            PdfCosDictionaryContainer type0Font = new PdfCosDictionaryContainer();
            type0Font[PdfNames.Type] = PdfNames.Font;
            type0Font[PdfNames.Subtype] = PdfNames.Type0;
            type0Font[PdfNames.Encoding] = new PdfCosName(CjkFontTables.Encodings[fontFaceIndexBy4]);
            type0Font[PdfNames.BaseFont] = new PdfCosName(CjkFontTables.BaseFontNames[fontFaceIndex]);
            PdfCosArray descendantFonts = new PdfCosArray();
            descendantFonts.Add(font);
            type0Font[PdfNames.DescendantFonts] = descendantFonts;
            #endregion

            return type0Font;
        }

        /// <summary>
        /// Needs a /DescendantFonts array whose first entry is a dictionary containing a
        /// /FontDescriptor dictionary, the shape that CreatePclDictionary builds.
        /// </summary>
        private void ParseFontConfigurationDictionary()
        {
            PdfCosArray descendantFonts = this.CosDictionary[PdfNames.DescendantFonts] as PdfCosArray;
            PdfCosDictionary font = descendantFonts[0] as PdfCosDictionary;
            PdfCosDictionary fontDescriptor = font[PdfNames.FontDescriptor] as PdfCosDictionary;            

            // The fallback "/" makes Substring(1) return an empty string when /FontName is absent.
            // In all cases the leading slash is dropped before normalizing.
            string fontName = FontNameUtility.Normalize(fontDescriptor.GetKeyValueAsString("/FontName", "/").Substring(1));

            PdfCosArray fontBBox = fontDescriptor[PdfNames.FontBBox] as PdfCosArray;
            if (fontBBox == null)
            {
                // A box built by this class is RawText, so its text is split on spaces and
                // brackets, and any result other than four tokens is ignored. A token that fails
                // to parse becomes 0, because TryParse sets its output to 0 on failure.
                RawText fontBBoxRaw = fontDescriptor[PdfNames.FontBBox] as RawText;
                if (fontBBoxRaw != null)
                {
                    string[] tokens = fontBBoxRaw.Value.Split(new char[] {' ', '[', ']'}, StringSplitOptions.RemoveEmptyEntries);
                    if (tokens.Length == 4)
                    {
                        fontBBox = new PdfCosArray();
                        double num = 0;
                        for (int i = 0; i < tokens.Length; i++)
                        {
                            double.TryParse(tokens[i], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out num);
                            fontBBox.Add(new PdfCosNumber(num));
                        }
                    }
                }
            }

            // With no usable box, the metrics get 0 0 1000 1000. Missing descriptor entries below
            // read as 0.
            if (fontBBox == null)
                fontBBox = new PdfCosArray(new double[] { 0, 0, 1000, 1000 });            

            double ascent = fontDescriptor.GetKeyValueAsNumber("/Ascent", 0);
            double descent = fontDescriptor.GetKeyValueAsNumber("/Descent", 0);
            double leading = fontDescriptor.GetKeyValueAsNumber("/Leading", 0);
            double capHeight = fontDescriptor.GetKeyValueAsNumber("/CapHeight", 0);
            double xHeight = fontDescriptor.GetKeyValueAsNumber("/XHeight", 0);
            double stemV = fontDescriptor.GetKeyValueAsNumber("/StemV", 0);
            double stemH = fontDescriptor.GetKeyValueAsNumber("/StemH", 0);
            double avgWidth = fontDescriptor.GetKeyValueAsNumber("/AvgWidth", 0);
            double maxWidth = fontDescriptor.GetKeyValueAsNumber("/MaxWidth", 0);
            
            fontMetrics = new PdfFontMetrics(fontName, ascent, descent, leading, capHeight, xHeight, stemV, stemH, avgWidth, maxWidth, fontBBox.ReadArrayData());
        }
        
        internal override double Extra
        {
            // Scales entry 4 of the face's DescriptorMetrics row, the value written as /CapHeight,
            // by Size / 1000. Example: Size 12 and a value of 700 give 8.4. The value comes from
            // the tables via fontFace, not from the current dictionary.
            get
            {
                int fontFaceIndex = (int)this.fontFace;
                int fontFaceIndexBy4 = fontFaceIndex / 4;

                return this.Size * CjkFontTables.DescriptorMetrics[fontFaceIndexBy4][4] / 1000.0;
            }
        }

        internal override double Height
        {
            get
            {
                return this.Size;
            }
        }

        internal override bool IsEmbedded
        {
            // CreatePclDictionary puts no font program into the descriptor, so the font reports
            // itself as not embedded.
            get
            {
                return false;
            }
        }
    }
}
