using System.Text;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.FormattedContent
{
    /// <summary>
    /// Represents paragraph that can contain multiple blocks. 
    /// </summary>
    public class PdfFormattedParagraph
    {
        PdfFormattedBlockCollection m_blocks;
        PdfStringHorizontalAlign m_horizontalAlign;
        PdfFormattedParagraphLineSpacing m_lineSpacingMode;
        double m_lineSpacing;
        double m_spacingBefore;
        double m_spacingAfter;
        double m_firstLineIndent;
        double m_leftIndentation;
        double m_rightIndentation;
        PdfFormattedBlock m_bullet;
        PdfBrush m_backgroundColor;
        double m_backgroundBaselineOffset;

        /// <summary>
        /// Initializes new instance of PdfFormattedParagraph type.
        /// </summary>
        public PdfFormattedParagraph()
        {
            m_blocks = new PdfFormattedBlockCollection();
            m_horizontalAlign = PdfStringHorizontalAlign.Left;
            m_lineSpacingMode = PdfFormattedParagraphLineSpacing.Single;
        }

        /// <summary>
        /// Initializes new instance of PdfFormattedParagraph type with specified content.
        /// </summary>
        /// <param name="text">Text string.</param>
        public PdfFormattedParagraph(string text)
            : this()
        {
            m_blocks.Add(new PdfFormattedTextBlock(text));
        }

        /// <summary>
        /// Initializes new instance of PdfFormattedParagraph type with specified blocks.
        /// </summary>
        /// <param name="blocks">Collection of content blocks.</param>
        public PdfFormattedParagraph(params PdfFormattedBlock[] blocks)
            : this()
        {
            if (blocks == null)
            {
                throw new System.ArgumentNullException("blocks");
            }
            for (int blockIndex = 0; blockIndex < blocks.Length; blockIndex++)
            {
                if (blocks[blockIndex] != null)
                {
                    m_blocks.Add(blocks[blockIndex]);
                }
            }
        }

        /// <summary>
        /// Initializes new instance of PdfFormattedParagraph type.
        /// </summary>
        /// <param name="source">Source paragraph.</param>
        public PdfFormattedParagraph(PdfFormattedParagraph source)
            : this()
        {
            if (source == null)
            {
                throw new System.ArgumentNullException("source");
            }

            this.m_horizontalAlign = source.m_horizontalAlign;
            this.m_lineSpacingMode = source.m_lineSpacingMode;
            this.m_lineSpacing = source.m_lineSpacing;
            this.m_spacingBefore = source.m_spacingBefore;
            this.m_spacingAfter = source.m_spacingAfter;
            this.m_firstLineIndent = source.m_firstLineIndent;
            this.m_leftIndentation = source.m_leftIndentation;
            this.m_rightIndentation = source.m_rightIndentation;
            // The bullet and background brush are shared with the source, as are the blocks
            // themselves.
            this.m_bullet = source.m_bullet;
            this.m_backgroundColor = source.m_backgroundColor;
            this.m_backgroundBaselineOffset = source.m_backgroundBaselineOffset;

            for (int blockIndex = 0; blockIndex < source.Blocks.Count; blockIndex++)
            {
                if (source.Blocks[blockIndex] != null)
                {
                    m_blocks.Add(source.Blocks[blockIndex]);
                }
            }
        }

        /// <summary>
        /// Gets collection of content blocks. 
        /// </summary>
        public PdfFormattedBlockCollection Blocks
        {
            get
            {
                return m_blocks;
            }
        }

        /// <summary>
        /// Gets or sets horizontal alignment for text blocks.
        /// </summary>
        public PdfStringHorizontalAlign HorizontalAlign
        {
            get
            {
                return m_horizontalAlign;
            }
            set
            {
                m_horizontalAlign = value;
            }
        }

        /// <summary>
        /// Gets or sets line spacing mode.
        /// </summary>
        public PdfFormattedParagraphLineSpacing LineSpacingMode
        {
            get
            {
                return m_lineSpacingMode;
            }
            set
            {
                m_lineSpacingMode = value;
            }
        }

        /// <summary>
        /// Gets or sets line spacing.
        /// </summary>
        public double LineSpacing
        {
            get
            {
                return m_lineSpacing;
            }
            set
            {
                m_lineSpacing = value;
            }
        }

        /// <summary>
        /// Gets or sets space before the paragraph.
        /// </summary>
        public double SpacingBefore
        {
            get
            {
                return m_spacingBefore;
            }
            set
            {
                m_spacingBefore = value;
            }
        }

        /// <summary>
        /// Gets or sets space after the paragraph.
        /// </summary>
        public double SpacingAfter
        {
            get
            {
                return m_spacingAfter;
            }
            set
            {
                m_spacingAfter = value;
            }
        }

        /// <summary>
        /// Gets or sets first line left indentation.
        /// </summary>
        public double FirstLineIndent
        {
            get
            {
                return m_firstLineIndent;
            }
            set
            {
                m_firstLineIndent = value;
            }
        }

        /// <summary>
        /// Gets or sets paragraph left indentation.
        /// </summary>
        public double LeftIndentation
        {
            get
            {
                return m_leftIndentation;
            }
            set
            {
                m_leftIndentation = value;
            }
        }

        /// <summary>
        /// Gets or sets paragraph right indentation.
        /// </summary>
        public double RightIndentation
        {
            get
            {
                return m_rightIndentation;
            }
            set
            {
                m_rightIndentation = value;
            }
        }

        /// <summary>
        /// Gets or sets paragraph bullet. 
        /// </summary>
        public PdfFormattedBlock Bullet
        {
            get
            {
                return m_bullet;
            }
            set
            {
                m_bullet = value;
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

        /// <summary>
        /// Returns string representation of content.
        /// </summary>
        /// <returns>String representation of content.</returns>
        public override string ToString()
        {
            StringBuilder str = new StringBuilder();
            for (int blockIdx = 0; blockIdx < m_blocks.Count; blockIdx++)
            {
                str.Append(m_blocks[blockIdx].ToString());
            }
            return str.ToString();
        }

        // gets rows created be wordWrap method on the content blocks.
        internal System.Collections.Generic.List<TextBlockGroup> WordRows
        {
            get
            {
                PdfFormattedTextBlock wordBlock = null;
                System.Collections.Generic.List<TextBlockGroup> releaseRows = new System.Collections.Generic.List<TextBlockGroup>();
                if (m_blocks.Count > 0)
                {
                    for (int blockIndex = 0; blockIndex < m_blocks.Count; blockIndex++)
                    {
                        wordBlock = m_blocks[blockIndex] as PdfFormattedTextBlock;
                        // Only text blocks produce rows; any other block type is skipped
                        // here.
                        if (wordBlock == null)
                        {
                            continue;
                        }
                        System.Collections.Generic.List<PdfFormattedTextBlock> wordBlocks = wordBlock.SplitIntoWords();
                        if (wordBlocks.Count > 0)
                        {
                            int wordIndex = 0;
                            // A block that starts mid word, following a block that ended mid word,
                            // joins the same row so that word is not broken across rows.
                            if (releaseRows.Count > 0)
                            {
                                string lastWord = releaseRows[releaseRows.Count - 1].PrintConnection[releaseRows[releaseRows.Count - 1].PrintConnection.Count - 1].Text;
                                bool lastWordwhiteSpaceendingg = lastWord.EndsWith(" ") || lastWord.EndsWith("\n");
                                string nextWord = wordBlocks[0].Text;
                                bool nextWordStartingWithWhiteSpace = nextWord.StartsWith(" ") || nextWord.StartsWith("\n") || nextWord.StartsWith("\r");
                                // combine text block - do not use begin new wordRow.
                                if (!lastWordwhiteSpaceendingg && !nextWordStartingWithWhiteSpace)
                                {
                                    releaseRows[releaseRows.Count - 1].PrintConnection.Add(wordBlocks[0]);
                                    wordIndex++;
                                }
                            }

                            // begin new wordRow and add all other blocks.
                            while (wordIndex < wordBlocks.Count)
                            {
                                // Each remaining word becomes its own piece; the wrap then packs
                                // these pieces into rows by width.
                                TextBlockGroup row = new TextBlockGroup();
                                releaseRows.Add(row);
                                row.PrintConnection.Add(wordBlocks[wordIndex]);
                                wordIndex++;
                            }
                        }
                    }
                }
                return releaseRows;
            }
        }
    }
}
