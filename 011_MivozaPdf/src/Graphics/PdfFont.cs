/*
 * Abstract base for fonts that the library writes or loads. It holds a random resource label, the
 * font's COS dictionary, its metrics and its style flags, and it turns strings into content-stream
 * bytes. Subclasses supply per-character widths, raw string encoding, height and embedding. The
 * base sums those widths in GetTextWidth, and both line fitting and justified spacing in
 * InsertText rely on that sum. Load reads an existing font dictionary and picks a subclass from
 * /Subtype, /BaseFont and the descendant fonts.
 */
using System;
using System.Linq;
using System.Text;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Core.Encodings;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a PDF font.
    /// </summary>
    public abstract class PdfFont
    {
        private PdfTextRenderingMode textRenderingMode = PdfTextRenderingMode.Default;

        /// <summary>
        /// Gets or sets the text rendering mode.
        /// </summary>
        public PdfTextRenderingMode TextRenderingMode
        {
            get
            {
                return this.textRenderingMode;
            }
            set
            {
                this.textRenderingMode = value;
            }
        }
        
        /// <summary>
        /// The custom font label.
        /// </summary>
        protected string label;

        /// <summary>
        /// The label, the name the font goes by in a resource dictionary.
        /// </summary>
        internal string Label
        {
            get
            {
                return this.label;
            }
        }

        /// <summary>
        /// The font encoding.
        /// </summary>
        protected PdfEncoding encoding;

        /// <summary>
        /// Gets the encoding.
        /// </summary>
        internal PdfEncoding Encoding
        {
            get
            {
                return this.encoding;
            }
            set
            {
                this.encoding = value;
            }
        }

        /// <summary>
        /// The font metrics.
        /// </summary>
        protected PdfFontMetrics fontMetrics;

        /// <summary>
        /// Initializes a new instance of the PdfFont class.
        /// </summary>
        internal PdfFont()
        {
            // Builds a seed from the GUID's sixteen bytes, weighted by powers of two from 32768
            // down to 1, so fonts created within the same tick usually get different seeds. The
            // largest possible sum, 255 × 65535, stays well inside int range.
            Guid g = Guid.NewGuid();
            byte[] bytes = g.ToByteArray();
            int value = 0;
            for (int i = 0; i < bytes.Length; i++)
                value += bytes[i] * (1 << (15 - i));

            Random r = new Random(Environment.TickCount + value);
            
            char c1, c2, c3, c4, c5, c6;
            c1 = (char)(r.Next(26) + 65);
            c2 = (char)(r.Next(26) + 65);
            c3 = (char)(r.Next(26) + 65);
            c4 = (char)(r.Next(26) + 65);
            c5 = (char)(r.Next(26) + 65);
            c6 = (char)(r.Next(26) + 65);

            // Each letter is r.Next(26) + 65, which is an uppercase A to Z. The label has the form
            // "/QWERTY+": a slash so it can be used as a PDF name, then six letters, then a plus
            // sign.
            this.label = string.Format(System.Globalization.CultureInfo.InvariantCulture, "/{0}{1}{2}{3}{4}{5}+", c1, c2, c3, c4, c5, c6);
        }
        
        /// <summary>
        /// Gets the PDF font metrics.
        /// </summary>
        public PdfFontMetrics Metrics
        {
            get
            {
                return this.fontMetrics;
            }
        }
        
        /// <summary>
        /// BaseFont and BaseFontValue read this dictionary, so it must be set before either is
        /// used.
        /// </summary>
        private PdfCosDictionary cosDictionary;
        
        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return this.cosDictionary;
            }
            set
            {
                this.cosDictionary = value;
            }
        }
        
        internal string BaseFontValue
        {
            get
            {
                string text = this.BaseFont;
                // Drops everything up to and including the first plus sign and then restores the
                // slash, so "/ABCDEF+Arial" becomes "/Arial". A name without a plus sign is
                // returned unchanged.
                int pos = text.IndexOf("+");
                if (pos >= 0)
                    text = "/" + text.Substring(pos + 1);
                return text;
            }
        }
        
        internal string BaseFont
        {
            get
            {
                return cosDictionary.GetKeyValueAsString("/BaseFont", "");
            }
        }

        internal abstract double Height
        {
            get;
        }
        
        internal abstract double Extra
        {
            get;
        }
        
        /// <summary>
        /// Gets text bytes that are encoded using the font encoding.
        /// </summary>
        /// <param name="text">The text to encode.</param>
        /// <returns>An array of bytes.</returns>
        public virtual byte[] EncodeString(string text)
        {
            if (text == null)
                throw new ArgumentNullException("text");

            // The encoded form carries one delimiter byte at each end, such as the angle brackets
            // of a hex string. Copying Length − 2 bytes starting at index 1 strips both. Output
            // shorter than two bytes gives a negative array size and throws.
            byte[] tempBytes = InternalEncodeString(text);
            byte[] bytes = new byte[tempBytes.Length - 2];
            System.Array.Copy(tempBytes, 1, bytes, 0, bytes.Length);

            return bytes;
        }
        
        internal abstract bool IsEmbedded
        {
            get;
        }

        internal abstract byte[] InternalEncodeString(string text);

        internal virtual byte[] InsertText(string text, double spacing)
        {
            int count = 0;
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == ' ')
                    count++;
            }

            text = EscapeText(text);

            if (count > 0)
            {
                // Spreads the gap between the target width and the natural width evenly over the
                // spaces, in thousandths of a unit of font size. Example: target 100, width 80,
                // two spaces and Size 10 give 1000 × 20 / 2 / 10 = 1000.
                spacing = 1000.0 * (spacing - GetTextWidth(text)) / count / Size;

                // Each space becomes ")-N( ", which closes the string, puts in a negative TJ
                // adjustment that moves the following glyphs right, and reopens the string. With
                // an adjustment of 1000, "a b" becomes "(a)-1000( b)".
                text = text.Replace(" ", string.Format(System.Globalization.CultureInfo.InvariantCulture, ")-{0:0.######}( ", spacing));
            }
            
            text = "(" + text + ")";

            return Pdf.Pcl.FontEncodings.Default.GetBytes(text);
        }
        
        internal virtual string EscapeText(string text)
        {
            // Backslashes are doubled first; if this were done later, the backslashes added for
            // the other characters would be doubled too. Parentheses are escaped so that an
            // unbalanced one cannot close the literal string early.
            StringBuilder sb = new StringBuilder(text);
            sb.Replace("\\", "\\\\");
            sb.Replace("\n", "\\n");
            sb.Replace("\r", "\\r");
            sb.Replace("\t", "\\t");
            sb.Replace("\b", "\\b");
            sb.Replace("\f", "\\f");
            sb.Replace("(", "\\(");
            sb.Replace(")", "\\)");

            return sb.ToString();
        }
        
        internal virtual void ClearText(string text)
        {
        }

        /// <summary>
        /// Gets the number of characters from the text that fit in the given width.
        /// </summary>
        /// <param name="text">The text to measure.</param>
        /// <param name="width">The available width.</param>
        /// <param name="slo">The layout options.</param>
        /// <returns>The number of characters that fit.</returns>
        protected internal virtual int GetFittedTextLength(string text, double width, PdfStringLayoutOptions slo)
        {
            int pos;
            int length = 0;
            int partLength = 0;
            int trimmedLength = 0;
            double lineWidth = 0.0;
            double partWidth;
            char[] spaceCharacters = new char[] { ' ' };
            char[] delimiterCharacters = new char[] { ' ', '\r', '\n' };
            string remaining;
            string part;
            bool isWord = false;
            bool isFirstWord = true;

            // For justified text, leading spaces are removed before measuring and their count is
            // added back to the result. They take up no width but stay in the returned length.
            if (slo.HorizontalAlign != PdfStringHorizontalAlign.Justified)
            {
                remaining = text;
            }
            else
            {
                remaining = text.TrimStart(spaceCharacters);
                trimmedLength = text.Length - remaining.Length;
            }

            do
            {
                // Each pass takes one part: either the run of characters before the next space or
                // line break (a word), or a single delimiter. "\r\n" counts as one two-character
                // part.
                pos = remaining.IndexOfAny(delimiterCharacters);
                if (pos >= 0)
                {
                    if (pos == 0)
                    {
                        partLength = 1;
                        if (remaining[0] == '\r' && remaining.Length > 1 && remaining[1] == '\n')
                            partLength = 2;
                        isWord = false;
                    }
                    else
                    {
                        partLength = pos;
                        isWord = true;
                    }

                    part = remaining.Substring(0, partLength);
                    remaining = remaining.Substring(partLength);
                }
                else
                {
                    part = remaining;
                    partLength = part.Length;
                    remaining = "";
                    isWord = true;
                }

                // A word that would overflow ends the line unless it is the first word, while
                // delimiters are always added. Example: Size 10, every character 1000 units wide,
                // width 45, "ab cd ef". "ab" reaches 20 and the space 30; "cd" would reach 50, so
                // the result is 3.
                partWidth = GetTextWidth(part);
                if (isWord && lineWidth + partWidth > width && !isFirstWord)
                    break;

                lineWidth += partWidth;
                length += partLength;

                // Only the first word can exceed the width on its own. With ForceLongWordsWrap,
                // the length is reset to the number of that word's characters that fit one by one.
                // Otherwise the length is returned negated.
                if (isWord && isFirstWord)
                {
                    isFirstWord = false;
                    if (partWidth > width)
                    {
                        if (slo.ForceLongWordsWrap)
                        {
                            double wrappedWidth = 0.0;
                            for (length = 0; length < part.Length; length++)
                            {
                                double charWidth = GetTextWidth(part.Substring(length, 1));
                                if (wrappedWidth + charWidth > width)
                                    break;
                                wrappedWidth += charWidth;
                            }
                            break;
                        }

                        length = -length;
                        break;
                    }
                }

                // A line break ends the line after it has been counted, so the result includes the
                // break characters.
                if (part != "" && (part[0] == '\r' || part[0] == '\n'))
                    break;
            }
            while (remaining != "");

            return length + trimmedLength;
        }
        
        /// <summary>
        /// Gets or sets the font size.
        /// </summary>
        public double Size
        {
            get;
            set;
        }
        
        /// <summary>
        /// Gets or sets the value indicating whether to put the text in bold font weight.
        /// </summary>
        public virtual bool Bold
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the value indicating whether to put the text in italics.
        /// </summary>
        public virtual bool Italic
        {
            get;
            set;
        }
        
        /// <summary>
        /// Gets or sets the value indicating whether to underline the text.
        /// </summary>
        public bool Underline
        {
            get;
            set;
        }
        
        /// <summary>
        /// Gets or sets the value indicating whether to strikethrough the text.
        /// </summary>
        public bool Strikethrough
        {
            get;
            set;
        }
        
        /// <summary>
        /// Gets or sets the strikethrough offset in points.
        /// </summary>
        public double StrikethroughOffset
        {
            get;
            set;
        }
        
        /// <summary>
        /// Character widths are in thousandths of an em, so the sum is scaled by Size / 1000, and
        /// null text measures as zero. Bold italic adds Size × 0.039 once per call, so it is added
        /// once per part when text is measured in parts. Example: Size 12 with widths totalling
        /// 1500 gives 18, or 18.468 in bold italic.
        /// </summary>
        internal virtual double GetTextWidth(string text)
        {
            double width = 0.0;            
            if (text != null)
            {
                for (int i = 0; i < text.Length; i++)
                    width += GetCharacterWidth(text[i]);                
            }
            
            double gradientMargin = 0.0;
            if (this.Bold && this.Italic)
                gradientMargin = this.Size / 10.0 * 0.39;

            return width * this.Size / 1000.0 + gradientMargin;            
        }
        
        internal abstract double GetCharacterWidth(char character);

        
        /// <summary>
        /// Returns null for any subtype other than Type1, TrueType and Type0. It also returns null
        /// for a Type0 font that takes the descendant path but has no /DescendantFonts array.
        /// </summary>
        internal static PdfFont Load(PdfCosDictionary fontCosDictionary)
        {
            PdfFont font = null;

            string type = fontCosDictionary.GetKeyValueAsString("/Subtype", "");
            string name = fontCosDictionary.GetKeyValueAsString("/BaseFont", "");
            
            switch (type)
            {
                case "/Type1":
                    {
                        // A Type1 font with a descriptor becomes PdfStandardFont only when its
                        // name is in CjkFontTables.BaseFontNames and it has no /Widths. Any other
                        // such font becomes PdfType1Font.
                        PdfCosDictionary descriptor = fontCosDictionary[PdfNames.FontDescriptor] as PdfCosDictionary;
                        
                        if (descriptor != null)
                        {
                            if (System.Array.IndexOf(Pdf.Pcl.CjkFontTables.BaseFontNames, name) != -1 && fontCosDictionary[PdfNames.Widths] == null)
                                font = new PdfStandardFont(fontCosDictionary);
                            else
                                font = new PdfType1Font(fontCosDictionary);
                        }
                        else
                        {
                            // Without a descriptor, the font is treated as standard. A missing
                            // /Encoding is then written into the caller's own dictionary as
                            // WinAnsiEncoding.
                            font = new PdfStandardFont(fontCosDictionary);
                            if (fontCosDictionary[PdfNames.Encoding] == null)
                                fontCosDictionary[PdfNames.Encoding] = PdfNames.WinAnsiEncoding;
                        }
                    }
                    break;
                case "/TrueType":
                    {
                        font = new PdfTrueTypeFont(fontCosDictionary, false);
                    }
                    break;
                case "/Type0":
                    {                        
                        // The test is > 0, not >= 0, so a name matching the first entry of
                        // Pdf.Pcl.CjkFontTables.BaseFontNames falls through to the descendant font check.
                        if (System.Array.IndexOf(Pdf.Pcl.CjkFontTables.BaseFontNames, name) > 0)
                        {
                            font = new Pdf.Pcl.PclFontStandard(fontCosDictionary);
                        }
                        else
                        {                            
                            PdfCosArray descendantFonts = fontCosDictionary.GetKeyValueAsArray("/DescendantFonts", null);
                            
                            if (descendantFonts != null)
                            {                                
                                // Only the first descendant is inspected, and it must be a
                                // dictionary. CIDFontType2 goes to PdfTrueTypeFont and every other
                                // subtype goes to PclFontStandard.
                                PdfCosDictionary descendantFontCosDictionary = descendantFonts[0] as PdfCosDictionary;
                                type = descendantFontCosDictionary.GetKeyValueAsString("/Subtype", "");
                                
                                if (type == "/CIDFontType2")
                                {
                                    font = new PdfTrueTypeFont(fontCosDictionary, false);
                                }
                                else
                                {
                                    font = new Pdf.Pcl.PclFontStandard(fontCosDictionary);
                                }
                            }
                        }
                    }
                    break;
            }

            return font;
        }
    }
}
