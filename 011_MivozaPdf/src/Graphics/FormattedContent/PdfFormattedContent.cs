using System;
using System.Collections.Generic;

namespace Mivoza.Pdf.Graphics.FormattedContent
{
    /// <summary>
    /// Represents formatted content consisting of paragraphs and text blocks.
    /// </summary>
    public class PdfFormattedContent
    {
        /// <summary>
        /// Width used when a zero width is requested and no earlier wrap width exists, so content
        /// lays out on effectively one unbounded row per hard line.
        /// </summary>
        const double c_maxPdfFormattedContentWidth = 999999;

        PdfFormattedParagraphCollection m_paragraphs;

        /// <summary>
        /// Rows produced by the last wrap; valid only while m_wordWrapWidth is not negative.
        /// </summary>
        Pcl.FormattedWordRowCollection m_wordRows;
        /// <summary>
        /// Negative means no wrap result is cached; Height and ParagraphHeights throw while it
        /// stays negative.
        /// </summary>
        double m_wordWrapWidth;
        /// <summary>
        /// Set only on content returned by SplitByBox.
        /// </summary>
        bool m_fontWasInitialized;

        // initializes formatted content instance.
        /// <summary>
        /// Initializes new instance of PdfFormattedContent type.
        /// </summary>
        public PdfFormattedContent()
        {
            m_paragraphs = new PdfFormattedParagraphCollection();
            // Marks the wrap cache as empty so the first Wrap always lays out.
            m_wordWrapWidth = -1;
        }

        // initializes formatted content instance with specified single line of text.
        /// <summary>
        /// Initializes new instance of PdfFormattedContent type with specified text.
        /// </summary>
        /// <param name="text">Formatted text string.</param>
        public PdfFormattedContent(string text)
            : this()
        {
            if (text == null)
            {
                throw new ArgumentNullException("text");
            }
            m_paragraphs.Add(new PdfFormattedParagraph(text));
        }

        // initializes formatted content instance with specified formatted content.
        /// <summary>
        /// Initializes new instance of PdfFormattedContent type with specified formatted content as source.
        /// </summary>
        /// <param name="source">Source formatted content.</param>
        public PdfFormattedContent(PdfFormattedContent source)
        {
            // Paragraph objects are copied but their blocks, bullet and brushes are shared with
            // the source.
            m_paragraphs = new PdfFormattedParagraphCollection();
            for (int paraIdx = 0; paraIdx < source.m_paragraphs.Count; paraIdx++)
            {
                m_paragraphs.Add(new PdfFormattedParagraph(source.m_paragraphs[paraIdx]));
            }
            // The copy starts with no cached rows even if the source was wrapped.
            m_wordWrapWidth = -1;
        }

        /// <summary>
        /// Gets collection of paragraphs.
        /// </summary>
        public PdfFormattedParagraphCollection Paragraphs
        {
            get
            {
                return m_paragraphs;
            }
        }

        /// <summary>
        /// Gets total height for all paragraphs.
        /// </summary>
        public double Height
        {
            get
            {
                // A non-negative width alone is taken as proof that m_wordRows holds a matching
                // layout.
                if (m_wordWrapWidth < 0)
                {
                    throw new InvalidOperationException("The Height property can be read after the Wrap method has been called with a specific width.");
                }

                // calculate height for all displayed rows.
                double paragraphHeight = 0;
                for (int rowIdx = 0; rowIdx < m_wordRows.Count; rowIdx++)
                {
                    // Spacing before is added for every first row, including the very first row of
                    // the content.
                    if (m_wordRows[rowIdx].IsFirstRowInParagraph)
                    {
                        paragraphHeight += m_wordRows[rowIdx].GenerateTemplate.SpacingBefore;
                    }
                    // The first row of the content and of each paragraph always takes its own
                    // tallest block height, so line spacing only affects the rows after it.
                    if (rowIdx == 0 || m_wordRows[rowIdx].IsFirstRowInParagraph)
                    {
                        // ListAspect is the tallest block in the row; for example a 10 point block
                        // beside a 14 point block gives 14.
                        paragraphHeight += m_wordRows[rowIdx].ListAspect;
                    }
                    else
                    {
                        switch (m_wordRows[rowIdx].GenerateTemplate.LineSpacingMode)
                        {
                            case PdfFormattedParagraphLineSpacing.Single:
                                paragraphHeight += m_wordRows[rowIdx].ListAspect;
                                break;
                            // Exact mode ignores the block heights and uses LineSpacing as the row
                            // height.
                            case PdfFormattedParagraphLineSpacing.Exact:
                                paragraphHeight += m_wordRows[rowIdx].GenerateTemplate.LineSpacing;
                                break;
                            // Multiple mode scales the row height; a 12 point row with LineSpacing
                            // 1.5 adds 18.
                            case PdfFormattedParagraphLineSpacing.Multiple:
                                paragraphHeight += m_wordRows[rowIdx].ListAspect * m_wordRows[rowIdx].GenerateTemplate.LineSpacing;
                                break;
                        }
                    }
                    // DeployLine on a row marks the last row of its paragraph, so spacing after is
                    // added once per paragraph.
                    if (m_wordRows[rowIdx].DeployLine)
                    {
                        paragraphHeight += m_wordRows[rowIdx].GenerateTemplate.SpacingAfter;
                    }
                }
                return paragraphHeight;
            }
        }

        /// <summary>
        /// Gets collection containing paragraph heights.
        /// </summary>
        public double[] ParagraphHeights
        {
            get
            {
                if (m_wordWrapWidth < 0)
                {
                    throw new InvalidOperationException("The ParagraphHeights property can be read after the Wrap method has been called with a specific width.");
                }

                // One slot per paragraph, or per paragraph start among the rows when those are
                // more, as on content returned by SplitByBox.
                int paragraphCount = 0;
                for (int rowIdx = 0; rowIdx < m_wordRows.Count; rowIdx++)
                {
                    if (m_wordRows[rowIdx].IsFirstRowInParagraph || rowIdx == 0)
                    {
                        paragraphCount++;
                    }
                }
                double[] paragraphHeights = new double[Math.Max(m_paragraphs.Count, paragraphCount)];
                int paragraphIdx = -1;
                // calculate height for all displayed rows.
                for (int rowIdx = 0; rowIdx < m_wordRows.Count; rowIdx++)
                {
                    // A new paragraph index starts at each first row, and also at row 0 so split
                    // content that begins mid paragraph still has a slot.
                    if (m_wordRows[rowIdx].IsFirstRowInParagraph || rowIdx == 0)
                    {
                        paragraphIdx++;
                        paragraphHeights[paragraphIdx] += m_wordRows[rowIdx].GenerateTemplate.SpacingBefore;
                    }
                    if (m_wordRows[rowIdx].IsFirstRowInParagraph || rowIdx == 0)
                    {
                        paragraphHeights[paragraphIdx] += m_wordRows[rowIdx].ListAspect;
                    }
                    else
                    {
                        switch (m_wordRows[rowIdx].GenerateTemplate.LineSpacingMode)
                        {
                            case PdfFormattedParagraphLineSpacing.Single:
                                paragraphHeights[paragraphIdx] += m_wordRows[rowIdx].ListAspect;
                                break;
                            case PdfFormattedParagraphLineSpacing.Exact:
                                paragraphHeights[paragraphIdx] += m_wordRows[rowIdx].GenerateTemplate.LineSpacing;
                                break;
                            case PdfFormattedParagraphLineSpacing.Multiple:
                                paragraphHeights[paragraphIdx] += m_wordRows[rowIdx].ListAspect * m_wordRows[rowIdx].GenerateTemplate.LineSpacing;
                                break;
                        }
                    }
                    if (m_wordRows[rowIdx].DeployLine)
                    {
                        paragraphHeights[paragraphIdx] += m_wordRows[rowIdx].GenerateTemplate.SpacingAfter;
                    }
                }
                return paragraphHeights;
            }
        }

        internal Pcl.FormattedWordRowCollection WordRows
        {
            get
            {
                return m_wordRows;
            }
        }

        internal double WordWrapWidth
        {
            get
            {
                return m_wordWrapWidth;
            }
        }

        internal bool FontWasInitialized
        {
            get
            {
                return m_fontWasInitialized;
            }
        }

        /// <summary>
        /// Splits formatted contents to fit the specified dimensions and returns released overflow content.
        /// </summary>
        /// <param name="width">Maximum width.</param>
        /// <param name="height">Maximum total height for all paragraphs.</param>
        /// <returns>Returns overflow content that did not fit into bounding box.</returns>
        public PdfFormattedContent SplitByBox(double width, double height)
        {
            return SplitByBox(width, height, false);
        }

        /// <summary>
        /// Splits formatted contents to fit the specified dimensions and returns released overflow content.
        /// </summary>
        /// <param name="width">Maximum width.</param>
        /// <param name="height">Maximum total height for all paragraphs.</param>
        /// <param name="updateParagraphs">If true, original paragraphs will be rebuilt if any overflow occured.</param>
        /// <returns>Returns overflow content that did not fit into bounding box.</returns>
        public PdfFormattedContent SplitByBox(double width, double height, bool updateParagraphs)
        {
            // Wrapping here may return the cached rows when the width matches the last wrap.
            m_wordRows = WordWrap(width);
            // Content with no paragraphs has nothing to split and returns null rather than empty
            // content.
            if (m_wordRows.Count == 0)
            {
                return null;
            }

            Pcl.FormattedWordRowCollection releasedWordRows = new Pcl.FormattedWordRowCollection();
            // The count is of rows that fit in the height; those leading rows are what get moved
            // out below.
            int releaseRowsCount = GetDisplayableRowCount(height);
            // Rows that fit are moved out of this instance into the returned piece, leaving the
            // overflow rows here.
            for (int rowIdx = 0; rowIdx < releaseRowsCount; rowIdx++)
            {
                // Always taking index 0 keeps the original order because each removal shifts the
                // rest forward.
                releasedWordRows.Add(m_wordRows[0]);
                m_wordRows.RemoveAt(0);
            }

            if (updateParagraphs)
            {
                // Must run after the rows are moved, since it rebuilds paragraphs from the rows
                // left behind.
                RebuildParagraphs();
            }

            PdfFormattedContent releasedContent = new PdfFormattedContent();
            // The returned piece gets the fitted rows directly with the same width, so its Height
            // can be read without wrapping again.
            releasedContent.SetWordRows(releasedWordRows, width);
            releasedContent.m_fontWasInitialized = true;

            return releasedContent;
        }

        /// <summary>
        /// Wraps text into lines so that the lines do not exceed specified width.
        /// For identical widths and content Wrap method will do nothing as results were cached. 
        /// </summary>
        /// <param name="width">Maximum width.</param>
        public void Wrap(double width)
        {
            // Exact double comparison; any different width, including zero, goes through
            // OrderContext.
            if (m_wordWrapWidth == width)
            {
                return;
            }

            m_wordRows = WordWrap(width);
        }

        /// <summary>
        /// Clears state of last word wrapping operation.
        /// </summary>
        public void ClearWordWrapState()
        {
            // Resetting the width alone already invalidates the cache; the rows are also cleared
            // so shared row lists are emptied.
            m_wordWrapWidth = -1;
            if (m_wordRows != null)
            {
                m_wordRows.Clear();
            }
        }

        /// <summary>
        /// Adopts an already built row list and width as this instance's wrap cache; the list is
        /// not copied.
        /// </summary>
        internal void SetWordRows(Pcl.FormattedWordRowCollection wordRows, double wordWrapWidth)
        {
            m_wordRows = wordRows;
            m_wordWrapWidth = wordWrapWidth;
        }

        void RebuildParagraphs()
        {
            // All rows were moved out, so no paragraph remains.
            if (m_wordRows.Count == 0)
            {
                // empty content.
                m_paragraphs.Clear();
                return;
            }

            // paragraphs that were released to overflow should be removed.
            while (m_paragraphs.Count > 0)
            {
                // Reference comparison: paragraphs ahead of the first remaining row's paragraph
                // lie wholly in the moved part.
                if (m_paragraphs[0] == m_wordRows[0].GenerateTemplate)
                {
                    break;
                }
                else
                {
                    m_paragraphs.RemoveAt(0);
                }
            }

            // A remaining first row that begins a paragraph means no paragraph was cut in two.
            if (m_wordRows[0].IsFirstRowInParagraph)
            {
                // overflow didn't occur.
                return;
            }

            // The cut paragraph is replaced by a new one holding only its remaining rows, so the
            // moved part keeps the original object.
            PdfFormattedParagraph newParagraph = new PdfFormattedParagraph();
            PdfFormattedParagraph srcParagraph = m_wordRows[0].GenerateTemplate;
            for (int rowIdx = 0; rowIdx < m_wordRows.Count; rowIdx++)
            {
                // Stops at the first row of the next paragraph; only the cut paragraph is rebuilt.
                if ((object)m_wordRows[rowIdx].GenerateTemplate != srcParagraph)
                {
                    break;
                }

                // rebuild paragraphs. 
                m_wordRows[rowIdx].GenerateTemplate = newParagraph;
                for (int wordBlockIdx = 0; wordBlockIdx < m_wordRows[rowIdx].CleanWindow.Count; wordBlockIdx++)
                {
                    newParagraph.Blocks.Add(m_wordRows[rowIdx].CleanWindow[wordBlockIdx]);

                    // add space to separate rows.
                    PdfFormattedTextBlock wordBlock = m_wordRows[rowIdx].CleanWindow[wordBlockIdx] as PdfFormattedTextBlock;
                    // Rows were split at spaces that were trimmed, so a space is put back to keep
                    // words apart when the blocks are wrapped again.
                    if (wordBlock != null && !wordBlock.Text.EndsWith(" "))
                    {
                        wordBlock.Text += " ";
                    }
                }
            }

            // update other paragraph settings.
            newParagraph.FirstLineIndent = 0;
            newParagraph.Bullet = null;
            newParagraph.SpacingBefore = 0;
            newParagraph.LineSpacing = srcParagraph.LineSpacing;
            newParagraph.LineSpacingMode = srcParagraph.LineSpacingMode;
            newParagraph.SpacingAfter = srcParagraph.SpacingAfter;
            newParagraph.LeftIndentation = srcParagraph.LeftIndentation;
            newParagraph.RightIndentation = srcParagraph.RightIndentation;
            newParagraph.HorizontalAlign = srcParagraph.HorizontalAlign;
            // Without a bullet the continuation rows would shift left; the bullet's laid-out width
            // is folded into the left indent instead.
            if (srcParagraph.Bullet != null)
            {
                // bullet width should be included in indentation only for 1st paragraph which should be always 0 after rebuilding.
                newParagraph.LeftIndentation += srcParagraph.Bullet.JustifiedWidth;
            }

            // Only index 0 is replaced; the earlier loop guarantees it is the cut paragraph.
            m_paragraphs.RemoveAt(0);
            m_paragraphs.Insert(0, newParagraph);
        }

        // formats text for the specified maximum width.
        internal Pcl.FormattedWordRowCollection WordWrap(double wordWrapWidth)
        {
            // Zero means no width given: reuse the last wrap width, or the maximum width when none
            // is cached.
            if (wordWrapWidth == 0)
            {
                // no width was set, use maximum value or default.
                if (m_wordWrapWidth > 0)
                {
                    wordWrapWidth = m_wordWrapWidth;
                }
                else
                {
                    wordWrapWidth = c_maxPdfFormattedContentWidth;
                }
            }

            // Returning the cached rows means callers that hold the result share one list with
            // this instance.
            if (m_wordWrapWidth == wordWrapWidth)
            {
                // if same width use cached result
                return m_wordRows;
            }

            m_wordWrapWidth = wordWrapWidth;
            double wordRowWidth = wordWrapWidth;
            double iniWordRowWidth = wordRowWidth;
            m_wordRows = new Pcl.FormattedWordRowCollection();

            bool isFirstLineInNewParagraph = true; // indicates first line in new paragraph (new paragraph or page).
            List<Pcl.TextBlockGroup> lines = null;
            Pcl.TextBlockGroup line = null;
            PdfStringLayoutOptions printOptions = new PdfStringLayoutOptions();
            
            for (int paraIdx = 0; paraIdx < m_paragraphs.Count; paraIdx++)
            {
                // Each paragraph starts with its own row, marked first, before any text is placed.
                m_wordRows.Add(new Pcl.FormattedWordRow());
                m_wordRows[m_wordRows.Count - 1].GenerateTemplate = m_paragraphs[paraIdx];
                m_wordRows[m_wordRows.Count - 1].IsFirstRowInParagraph = true;
                // Room for text is the width less both indents; for example 500 - 20 - 10 = 470.
                wordRowWidth = wordWrapWidth - m_paragraphs[paraIdx].LeftIndentation - m_paragraphs[paraIdx].RightIndentation;
                if (m_paragraphs[paraIdx].Bullet != null)
                {
                    // On the first row the bullet occupies part of the row, so its width comes off
                    // the text room.
                    wordRowWidth -= m_paragraphs[paraIdx].Bullet.Width;
                    m_wordRows[m_wordRows.Count - 1].CleanWindow.Add(m_paragraphs[paraIdx].Bullet);
                }
                iniWordRowWidth = wordRowWidth;
                // A positive first-line indent only narrows the first row; a negative one widens
                // the later rows below.
                if (m_paragraphs[paraIdx].FirstLineIndent >= 0)
                {
                    iniWordRowWidth -= m_paragraphs[paraIdx].FirstLineIndent;
                }
                m_wordRows[m_wordRows.Count - 1].ClearPartition = iniWordRowWidth;
                isFirstLineInNewParagraph = true;

                printOptions.HorizontalAlign = m_paragraphs[paraIdx].HorizontalAlign;
                lines = m_paragraphs[paraIdx].WordRows;
                // An empty paragraph still gets one row holding a single space so it has a height.
                if (lines.Count == 0)
                {
                    // empty paragraph, still add line.
                    m_wordRows[m_wordRows.Count - 1].CleanWindow.Add(new PdfFormattedTextBlock(" "));
                }
                else
                {
                    bool lineAlreadyWrapped = false;
                    for (int lineIdx = 0; lineIdx < lines.Count; lineIdx++)
                    {
                        line = lines[lineIdx];
                        // A new row starts when a word does not fit in the remaining room, except
                        // for the first word which always stays, or when the previous word ended
                        // with a line break.
                        if (line.Width > iniWordRowWidth && lineIdx > 0 || lineAlreadyWrapped)
                        {
                            // new wordRow

                            m_wordRows.Add(new Pcl.FormattedWordRow());
                            m_wordRows[m_wordRows.Count - 1].GenerateTemplate = m_paragraphs[paraIdx];
                            iniWordRowWidth = wordRowWidth;
                            // A negative first-line indent is a hanging indent, so later rows gain
                            // that much room.
                            if (m_paragraphs[paraIdx].FirstLineIndent < 0)
                            {
                                iniWordRowWidth += m_paragraphs[paraIdx].FirstLineIndent;
                            }
                            m_wordRows[m_wordRows.Count - 1].ClearPartition = iniWordRowWidth;
                        }

                        // configure the wordRow aligment. If wrapped string ends with new line or ends with whitespace characters trim this characters.
                        PdfFormattedTextBlock firstWordBlock = line.PrintConnection[0] as PdfFormattedTextBlock;
                        PdfFormattedTextBlock lastWordBlock = line.PrintConnection[line.PrintConnection.Count - 1] as PdfFormattedTextBlock;
                        // A word ending in a line break forces the next word onto a new row.
                        lineAlreadyWrapped = lastWordBlock.Text.EndsWith("\n");

                        // Trailing whitespace and breaks are trimmed only from the paragraph's
                        // last word.
                        if (lineIdx == lines.Count - 1)
                        {
                            lastWordBlock.Text = lastWordBlock.Text.TrimEnd('\r', '\n', ' ', '\t');
                        }

                        // Leading whitespace is trimmed only from the first word of the paragraph.
                        if (isFirstLineInNewParagraph)
                        {
                            firstWordBlock.Text = firstWordBlock.Text.TrimStart('\r', '\n', ' ', '\t');
                        }

                        // The remaining room can go negative when a single word is wider than the
                        // row; that word still stays on its row.
                        iniWordRowWidth -= line.Width;
                        isFirstLineInNewParagraph = false;

                        Pcl.FormattedWordRow wordRow = m_wordRows[m_wordRows.Count - 1];
                        wordRow.GenerateTemplate = m_paragraphs[paraIdx];
                        for (int wordBlockIdx = 0; wordBlockIdx < line.PrintConnection.Count; wordBlockIdx++)
                        {
                            wordRow.CleanWindow.Add(line.PrintConnection[wordBlockIdx]);
                        }
                        wordRow.CloseDialog = lineAlreadyWrapped;
                    }
                    // Marks the paragraph's last row, which carries the spacing after.
                    m_wordRows[m_wordRows.Count - 1].DeployLine = true;
                }
            }

            // optimize rows. Rebuild if possible (wrapped or different types of items on the wordRow)
            PdfFormattedBlockCollection wordWrapNewRows = null;
            for (int wordRowIdx = 0; wordRowIdx < m_wordRows.Count; wordRowIdx++)
            {
                // rebuild wordRows if nececery.
                m_wordRows[wordRowIdx].ViewDirectory();
                // change wordRow alignment if cell width is > then total wordRow width.
                m_wordRows[wordRowIdx].ToggleImage = Pcl.FormattedWordRow.DisableView(m_wordRows[wordRowIdx], wordWrapWidth);
                // adjust wordRow colums.
                iniWordRowWidth = m_wordRows[wordRowIdx].ClearPartition;
                wordWrapNewRows = m_wordRows[wordRowIdx].CleanWindow;
                // remove end whitespace characters for fully filled wordRows
                ((PdfFormattedTextBlock)wordWrapNewRows[wordWrapNewRows.Count - 1]).Text = ((PdfFormattedTextBlock)wordWrapNewRows[wordWrapNewRows.Count - 1]).Text.TrimEnd();

                bool[] isFlexibleWidthColumn = new bool[wordWrapNewRows.Count];
                double totalFlexibleWidth = 0;
                // do not apply to the first row bullet. Since bullet width was already adjusted.
                int columnOffset = 0;
                // The first-row bullet keeps its own width and is left out of the stretching
                // below.
                if (m_wordRows[wordRowIdx].IsFirstRowInParagraph &&
                    m_wordRows[wordRowIdx].GenerateTemplate.Bullet != null)
                {
                    columnOffset = 1;
                    m_wordRows[wordRowIdx].CleanWindow[0].JustifiedWidth = m_wordRows[wordRowIdx].CleanWindow[0].Width;
                }
                for (int colIdx = columnOffset; colIdx < wordWrapNewRows.Count; colIdx++)
                {
                    // Blocks that contain a space are flexible and share out the remaining room;
                    // others keep their measured width.
                    isFlexibleWidthColumn[colIdx] = wordWrapNewRows[colIdx].IsWrappable;
                    if (isFlexibleWidthColumn[colIdx])
                    {
                        totalFlexibleWidth += wordWrapNewRows[colIdx].Width;
                    }
                    else
                    {
                        iniWordRowWidth -= wordWrapNewRows[colIdx].Width;
                    }
                }

                // adjust wordRow items
                for (int colIdx = columnOffset; colIdx < wordWrapNewRows.Count; colIdx++)
                {
                    if (isFlexibleWidthColumn[colIdx]) // expandable column - first cell for example, or column with fixed width
                    {
                        // Shares the leftover room in proportion to each flexible block's width;
                        // for example 300 left split between widths 100 and 200 gives 100 and 200.
                        wordWrapNewRows[colIdx].JustifiedWidth = iniWordRowWidth * (wordWrapNewRows[colIdx].Width / totalFlexibleWidth);
                    }
                    else //fixed column
                    {
                        wordWrapNewRows[colIdx].JustifiedWidth = wordWrapNewRows[colIdx].Width;
                    }
                }
            }
            return m_wordRows;
        }

        // returns count of displayable lines on page in specified height.
        internal int GetDisplayableRowCount(double height)
        {
            double dummy = 0;
            // The content height is not needed here, only the row count.
            int releaseRowsCount = GetDisplayableRowCount(height, out dummy);
            return releaseRowsCount;
        }

        // returns count of displayable lines on page in specified height and the actual content height.
        internal int GetDisplayableRowCount(double height, out double displayHeight)
        {
            int releaseRowsCount = 0;
            displayHeight = 0;
            double wordRowHeight = 0;
            double paragraphHeight = 0;
            for (int wordRowIdx = 0; wordRowIdx < m_wordRows.Count; wordRowIdx++)
            {
                wordRowHeight = 0;
                if (m_wordRows[wordRowIdx].IsFirstRowInParagraph)
                {
                    wordRowHeight += m_wordRows[wordRowIdx].GenerateTemplate.SpacingBefore;
                }
                // Same per-row height rule as Height, so the fitted rows match what Height reports
                // for them.
                if (wordRowIdx == 0 || m_wordRows[wordRowIdx].IsFirstRowInParagraph)
                {
                    wordRowHeight += m_wordRows[wordRowIdx].ListAspect;
                }
                else
                {
                    switch (m_wordRows[wordRowIdx].GenerateTemplate.LineSpacingMode)
                    {
                        case PdfFormattedParagraphLineSpacing.Single:
                            wordRowHeight += m_wordRows[wordRowIdx].ListAspect;
                            break;
                        case PdfFormattedParagraphLineSpacing.Exact:
                            wordRowHeight += m_wordRows[wordRowIdx].GenerateTemplate.LineSpacing;
                            break;
                        case PdfFormattedParagraphLineSpacing.Multiple:
                            wordRowHeight += m_wordRows[wordRowIdx].ListAspect * m_wordRows[wordRowIdx].GenerateTemplate.LineSpacing;
                            break;
                    }
                }

                // Stops at the first row that does not fit; later shorter rows are never pulled
                // forward.
                if (paragraphHeight + wordRowHeight > height)
                {
                    break;
                }

                // The reported height excludes spacing after the last fitted row.
                displayHeight = paragraphHeight + wordRowHeight;
                releaseRowsCount++;
                // Spacing after is added only once a row fits, and only counts toward the rows
                // that follow it.
                if (m_wordRows[wordRowIdx].DeployLine)
                {
                    wordRowHeight += m_wordRows[wordRowIdx].GenerateTemplate.SpacingAfter;
                }
                paragraphHeight += wordRowHeight;
            }
            return releaseRowsCount;
        }

        /// <summary>
        /// Returns string representation of content.
        /// </summary>
        /// <returns>String representation of content.</returns>
        public override string ToString()
        {
            string str = "";
            for (int paraIdx = 0; paraIdx < m_paragraphs.Count; paraIdx++)
            {
                // Paragraphs are joined with a carriage return and line feed.
                if (paraIdx > 0)
                {
                    str += "\r\n";
                }
                str += m_paragraphs[paraIdx].ToString();
            }
            return str;
        }
    }
}
