/*
 * Holds one run of text with its font, brushes, action and superscript and subscript lists, and
 * measures it from the font on each read. SplitIntoWords, which PdfFormattedParagraph.WordRows
 * calls, normalizes the text and cuts it into word pieces through GetPart. Each piece keeps its
 * trailing spaces or newline, so the paragraph can tell where a word ends. GetPart copies the
 * block and drops its scripts, so only the last piece gets them back. CanMergeWith and MergeWith
 * let a following text block be appended when both share the same font, brush and action
 * instances.
 */
using System.Collections.Generic;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.FormattedContent
{
    /// <summary>
    /// Represents an uniform block of text.
    /// </summary>
    public class PdfFormattedTextBlock : PdfFormattedBlock
    {
        /// <summary>
        /// Set by PdfFormattedContent.WordWrap: fixed blocks get their own Width, and blocks with a
        /// space share the row's leftover width in proportion to their Width. The copy constructor
        /// does not carry it over, so copies start at 0.
        /// </summary>
        double m_justifiedWidth;
        /// <summary>
        /// The public constructors and the Text setter turn null into an empty string.
        /// </summary>
        protected string text;
        PdfFont m_font;
        PdfBrush m_textColor;
        PdfBrush m_backgroundColor;
        double m_backgroundBaselineOffset;
        PdfAction m_action;
        List<PdfFormattedTextBlock> m_superscript;
        List<PdfFormattedTextBlock> m_subscript;

        /// <summary>
        /// Initializes new instance of PdfFormattedTextBlock type with empty string.
        /// </summary>
        public PdfFormattedTextBlock()
            : this("")
        {
        }

        /// <summary>
        /// Initializes new instance of PdfFormattedTextBlock type with specified string.
        /// </summary>
        /// <param name="text">Text string.</param>
        public PdfFormattedTextBlock(string text)
        {
            this.text = text != null ? text : "";
            // With no font given, the block uses Helvetica at size 10 with a black brush.
            m_font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            m_textColor = new PdfBrush(PdfRgbColor.Black);
            m_superscript = new List<PdfFormattedTextBlock>();
            m_subscript = new List<PdfFormattedTextBlock>();
        }

        /// <summary>
        /// Initializes new instance of PdfFormattedTextBlock type with specified text and font.
        /// </summary>
        /// <param name="text">Text string.</param>
        /// <param name="font">Font.</param>
        public PdfFormattedTextBlock(string text, PdfFont font)
        {
            this.text = text != null ? text : "";
            // The font is stored as given; Height, CloseDialog and Width read a null font as 0.
            m_font = font;
            m_textColor = new PdfBrush(PdfRgbColor.Black);
            m_superscript = new List<PdfFormattedTextBlock>();
            m_subscript = new List<PdfFormattedTextBlock>();
        }

        // copy constructor.
        internal PdfFormattedTextBlock(PdfFormattedTextBlock source)
        {
            // Font, brushes and action are shared by reference. The script lists are new lists
            // holding the same blocks, so GetPart can clear a copy's lists without touching the
            // source's lists.
            this.text = source.Text;
            this.m_font = source.Font;
            this.m_textColor = source.TextColor;
            this.m_backgroundColor = source.BackgroundColor;
            this.m_backgroundBaselineOffset = source.m_backgroundBaselineOffset;
            this.m_action = source.Action;
            this.m_superscript = new List<PdfFormattedTextBlock>();
            this.m_superscript.AddRange(source.Superscript);
            this.m_subscript = new List<PdfFormattedTextBlock>();
            this.m_subscript.AddRange(source.Subscript);
        }

        // gets height of word.
        internal override double Height
        {
            get
            {
                if (m_font == null)
                {
                    return 0;
                }
                return m_font.Height;
            }
        }

        // gets descent of word.
        internal override double CloseDialog
        {
            get
            {
                if (m_font == null)
                {
                    return 0;
                }
                // Returns the font's Extra value, or 0 without a font.
                return m_font.Extra;
            }
        }

        // gets width of word after wordWrap.
        internal override double Width
        {
            get
            {
                double width = 0;
                if (m_font != null && text != null)
                {
                    width = m_font.GetTextWidth(text);
                }
                // Only the wider of the superscript and subscript totals is added. For example,
                // text width 20 with superscripts summing to 6 and subscripts to 4 gives 26.
                width += System.Math.Max(SuperscriptWidth, SubscriptWidth);
                return width;
            }
        }

        internal double SuperscriptWidth
        {
            get
            {
                double superscriptWidth = 0;
                for (int subscriptIdx = 0; subscriptIdx < m_superscript.Count; subscriptIdx++)
                {
                    superscriptWidth += m_superscript[subscriptIdx].Width;
                }
                return superscriptWidth;
            }
        }

        internal double SuperscriptOffset
        {
            get
            {
                double superscriptHeight = 0;
                for (int subscriptIdx = 0; subscriptIdx < m_superscript.Count; subscriptIdx++)
                {
                    superscriptHeight = System.Math.Max(m_superscript[subscriptIdx].CloseDialog, superscriptHeight);
                }
                // Takes the largest CloseDialog among the superscripts, scales it by 0.65 and
                // subtracts it from this block's own value. For example, own 3 and largest 2 give
                // 3 - 1.3 = 1.7. With no superscripts the result is just the own value.
                return CloseDialog - 0.65 * superscriptHeight;
            }
        }

        internal double SubscriptWidth
        {
            get
            {
                double subscriptWidth = 0;
                for (int subscriptIdx = 0; subscriptIdx < m_subscript.Count; subscriptIdx++)
                {
                    subscriptWidth += m_subscript[subscriptIdx].Width;
                }
                return subscriptWidth;
            }
        }

        internal double SubscriptOffset
        {
            get
            {
                double subscriptDepth = 0;
                for (int subscriptIdx = 0; subscriptIdx < m_subscript.Count; subscriptIdx++)
                {
                    subscriptDepth = System.Math.Max(m_subscript[subscriptIdx].CloseDialog, subscriptDepth);
                }
                // Scales the largest subscript CloseDialog by -0.3, so a largest value of 2 gives
                // -0.6. No subscripts give 0.
                return -0.3 * subscriptDepth;
            }
        }

        internal override double JustifiedWidth
        {
            get
            {
                return m_justifiedWidth;
            }
            set
            {
                m_justifiedWidth = value;
            }
        }

        // gets value indicating that text can be wordWrapped.
        internal override bool IsWrappable
        {
            get
            {
                // Only the space character counts; a newline does not. Tabs are already spaces in
                // pieces made by SplitIntoWords.
                for (int charIdx = 0; charIdx < text.Length; charIdx++)
                {
                    if (text[charIdx] == ' ')
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Gets or sets text string of text block.
        /// </summary>
        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                text = value != null ? value : "";
            }
        }

        /// <summary>
        /// Gets or sets font of text block.
        /// </summary>
        public PdfFont Font
        {
            get
            {
                return m_font;
            }
            set
            {
                // Unlike the two-argument constructor, the setter rejects null.
                if (value == null)
                {
                    throw new System.ArgumentNullException("Font");
                }
                m_font = value;
            }
        }

        /// <summary>
        /// Gets or sets brush that will be used to draw text.
        /// </summary>
        public PdfBrush TextColor
        {
            get
            {
                return m_textColor;
            }
            set
            {
                m_textColor = value;
            }
        }

        /// <summary>
        /// Gets or sets background brush.
        /// </summary>
        public PdfBrush BackgroundColor
        {
            get
            {
                return m_backgroundColor;
            }
            set
            {
                m_backgroundColor = value;
            }
        }

        /// <summary>
        /// Gets or sets background baseline offset.
        /// </summary>
        public double BackgroundBaselineOffset
        {
            get
            {
                return m_backgroundBaselineOffset;
            }
            set
            {
                m_backgroundBaselineOffset = value;
            }
        }

        public PdfAction Action
        {
            get
            {
                return m_action;
            }
            set
            {
                m_action = value;
            }
        }

        /// <summary>
        /// Gets collection containing superscript text blocks.
        /// </summary>
        public List<PdfFormattedTextBlock> Superscript
        {
            get
            {
                return m_superscript;
            }
        }

        /// <summary>
        /// Gets collection containing subscript text blocks.
        /// </summary>
        public List<PdfFormattedTextBlock> Subscript
        {
            get
            {
                return m_subscript;
            }
        }

        /// <summary>
        /// Returns string representation of content.
        /// </summary>
        /// <returns>String representation of content.</returns>
        public override string ToString()
        {
            return text;
        }

        // returns part of existing text block.
        internal virtual PdfFormattedTextBlock GetPart(int releaseOffset, int releaseTotal)
        {
            // Substring throws ArgumentOutOfRangeException when the range falls outside the text.
            // Scripts are cleared so a piece never carries the whole block's scripts.
            PdfFormattedTextBlock releaseBlock = new PdfFormattedTextBlock(this);
            releaseBlock.Text = this.Text.Substring(releaseOffset, releaseTotal);
            releaseBlock.Superscript.Clear();
            releaseBlock.Subscript.Clear();
            return releaseBlock;
        }

        // splits text block into word blocks.
        internal List<PdfFormattedTextBlock> SplitIntoWords()
        {
            List<PdfFormattedTextBlock> releaseBlocks = new List<PdfFormattedTextBlock>();
            PdfFormattedTextBlock releaseBlock = null;
            int wordStartPos = 0;
            int wordEndPos = -1;
            // Carriage returns are removed and each tab becomes four spaces before splitting.
            // textBlock is a script-free copy holding this normalized text, and every piece is cut
            // from it.
            string wordString = text.Replace("\r", "");
            wordString = wordString.Replace("\t", "    ");
            PdfFormattedTextBlock textBlock = GetPart(0, this.Text.Length);
            textBlock.Text = wordString;
            char[] searchString = { ' ', '\n' };
            // The loop ends only in the no-match branch, which sets wordEndPos equal to
            // wordStartPos. For example, "ab  cd\nef" yields "ab  ", "cd\n" and "ef". A text that
            // is empty, or that ends in a space or newline, adds a final empty piece, so the list
            // is never empty.
            while (wordStartPos != wordEndPos)
            {
                wordEndPos = wordString.IndexOfAny(searchString, wordStartPos);
                // if specified substring not found, use all remaining.
                if (wordEndPos == -1)
                {
                    releaseBlock = textBlock.GetPart(wordStartPos, wordString.Length - wordStartPos);
                    wordEndPos = wordStartPos;
                }
                else
                {
                    // include whitespace
                    while (wordEndPos < wordString.Length && wordString[wordEndPos] == ' ')
                    {
                        // Runs of spaces stay attached to the word before them. Spaces that follow
                        // a newline start a piece of their own.
                        wordEndPos++;
                    }

                    // if last string character is different then search string - subtract 1 (not move to new line). leave search char at the end of the string.
                    if (wordEndPos >= wordString.Length || wordString[wordEndPos] != '\n')
                    {
                        // Steps back onto the last space so the next word starts a new piece. A
                        // newline right after the spaces is kept in the current piece instead.
                        wordEndPos--;
                    }

                    releaseBlock = textBlock.GetPart(wordStartPos, wordEndPos - wordStartPos + 1);
                    wordStartPos = wordEndPos + 1;
                }
                releaseBlocks.Add(releaseBlock);
            }

            if (releaseBlocks.Count > 0)
            {
                // Scripts go only on the final piece, so they follow the last word of the block.
                releaseBlocks[releaseBlocks.Count - 1].Superscript.AddRange(m_superscript);
                releaseBlocks[releaseBlocks.Count - 1].Subscript.AddRange(m_subscript);
            }

            return releaseBlocks;
        }

        internal override bool CanMergeWith(PdfFormattedBlock wordPart)
        {
            bool newType = false;
            PdfFormattedTextBlock next = wordPart as PdfFormattedTextBlock;
            if (next != null)
            {
                // The checks compare instances through object casts, so two equal but separate
                // fonts or brushes still prevent a merge.
                newType = (object)m_font == (object)next.Font &&
                    (object)m_textColor == (object)next.TextColor &&
                    (object)m_backgroundColor == (object)next.BackgroundColor &&
                    (object)m_action == (object)next.Action;
                newType = newType && m_superscript.Count == 0 && m_subscript.Count == 0 &&
                    next.m_superscript.Count == 0 && next.m_superscript.Count == 0;
            }

            // change type if next block is image.
            if (wordPart is TabTextBlock)
            {
                // A TabTextBlock argument always gives false, whatever the checks above returned.
                newType = false;
            }
            return newType;
        }

        internal override void MergeWith(PdfFormattedBlock wordPart)
        {
            PdfFormattedTextBlock textBlock = wordPart as PdfFormattedTextBlock;
            if (textBlock != null)
            {
                // Appends the text and both script lists. A block that is not a
                // PdfFormattedTextBlock leaves this one unchanged. Width is recomputed from the
                // combined text on its next read.
                this.text += textBlock.text;
                this.m_superscript.AddRange(textBlock.m_superscript);
                this.m_subscript.AddRange(textBlock.m_subscript);
            }
        }
    }
}
