using System;
using System.Collections.ObjectModel;
namespace Mivoza.Pdf.Pcl
{
    // formatted wordRow class selected for Wrap method as a result of text formatting.
    internal class FormattedWordRow
    {
        /// <summary>
        /// Blocks placed on this row, in order; the first block is the bullet on a bullet
        /// paragraph's first row.
        /// </summary>
        Graphics.FormattedContent.PdfFormattedBlockCollection m_wordRow;
        bool m_wordRowClosedDialog;
        bool isFirstRowInParagraph;
        bool m_deployLine;
        Graphics.FormattedContent.PdfFormattedParagraph m_generateTemplate;
        double m_toggleImage;
        double m_clearPartition;


        // initializes new wordRow
        internal FormattedWordRow()
        {
            m_wordRow = new Graphics.FormattedContent.PdfFormattedBlockCollection();
        }

        // gets wordRow.
        internal Graphics.FormattedContent.PdfFormattedBlockCollection CleanWindow
        {
            get
            {
                return m_wordRow;
            }
        }

        // gets max height for the wordRow.
        internal double ListAspect
        {
            get
            {
                double height = 0;
                for (int wordIdx = 0; wordIdx < m_wordRow.Count; wordIdx++)
                {
                    // An empty row yields 0.
                    height = Math.Max(height, m_wordRow[wordIdx].Height);
                }
                return height;
            }
        }

        // gets max descender value for the wordRow
        internal double OrderContext
        {
            get
            {
                double descender = 0;
                for (int wordIdx = 0; wordIdx < m_wordRow.Count; wordIdx++)
                {
                    descender = Math.Max(descender, m_wordRow[wordIdx].CloseDialog);
                }
                return descender;
            }
        }

        // gets widht of the wordRow.
        internal double FormatCondition
        {
            get
            {
                double widht = 0;
                for (int wordIdx = 0; wordIdx < m_wordRow.Count; wordIdx++)
                {
                    // Sums measured widths, not the widths set after stretching.
                    widht += m_wordRow[wordIdx].Width;
                }
                return widht;
            }
        }

        // gets or sets value indicates that wordRow ends with a line break.
        internal bool CloseDialog
        {
            get
            {
                return m_wordRowClosedDialog;
            }
            set
            {
                m_wordRowClosedDialog = value;
            }
        }

        // gets or sets value indicates that wordRow is first wordRow in the paragraph.
        internal bool IsFirstRowInParagraph
        {
            get
            {
                return isFirstRowInParagraph;
            }
            set
            {
                isFirstRowInParagraph = value;
            }
        }

        // gets or sets value indicates that wordRow is last wordRow in the paragraph.
        internal bool DeployLine
        {
            get
            {
                return m_deployLine;
            }
            set
            {
                m_deployLine = value;
            }
        }

        // wordWrap method paragraph reference
        internal Graphics.FormattedContent.PdfFormattedParagraph GenerateTemplate
        {
            get
            {
                return m_generateTemplate;
            }
            set
            {
                m_generateTemplate = value;
            }
        }

        // wordWrap method calculated left indentation.
        internal double ToggleImage
        {
            get
            {
                return m_toggleImage;
            }
            set
            {
                m_toggleImage = value;
            }
        }

        // wordWrap method adjusted width for columns from to the fit wordRow width. 
        internal double ClearPartition
        {
            get
            {
                return m_clearPartition;
            }
            set
            {
                m_clearPartition = value;
            }
        }

        // calculates actual left indentation for wordRow.
        internal static double DisableView(FormattedWordRow row, double wordRowMaxWidth)
        {
            // Later rows of a bullet paragraph are pushed right by the bullet width so they line
            // up with the first row's text.
            double bulletWidth = row.GenerateTemplate.Bullet != null && !row.IsFirstRowInParagraph ? row.GenerateTemplate.Bullet.Width : 0;
            double wordRowWidth = wordRowMaxWidth - row.GenerateTemplate.LeftIndentation - row.GenerateTemplate.RightIndentation - bulletWidth;
            double indentationLeft = row.GenerateTemplate.LeftIndentation + bulletWidth;
            if (row.IsFirstRowInParagraph && row.GenerateTemplate.FirstLineIndent >= 0)
            {
                indentationLeft += row.GenerateTemplate.FirstLineIndent;
            }
            // A hanging indent moves later rows right by its size.
            if (!row.IsFirstRowInParagraph && row.GenerateTemplate.FirstLineIndent < 0)
            {
                indentationLeft -= row.GenerateTemplate.FirstLineIndent;
            }
            // Centre and right alignment use the row's measured width; a row wider than its room
            // gets a negative offset and starts further left.
            if (row.GenerateTemplate.HorizontalAlign == Graphics.PdfStringHorizontalAlign.Center)
            {
                indentationLeft += (wordRowWidth - row.FormatCondition) / 2;
            }
            else if (row.GenerateTemplate.HorizontalAlign == Graphics.PdfStringHorizontalAlign.Right)
            {
                indentationLeft = indentationLeft + wordRowWidth - row.FormatCondition;
            }
            return indentationLeft;
        }

        //rebuild wordRow columns base on content type changes
        internal void ViewDirectory()
        {
            // The inner loop merges as many following blocks into this one as it accepts, so the
            // count is re-read after each removal.
            for (int wordIdx = 0; wordIdx < m_wordRow.Count - 1; wordIdx++)
            {
                do
                {
                    if (!m_wordRow[wordIdx].CanMergeWith(m_wordRow[wordIdx + 1]))
                    {
                        break; // go next word
                    }
                    else
                    {
                        // Merge first, then remove, so the merged block's content survives.
                        m_wordRow[wordIdx].MergeWith(m_wordRow[wordIdx + 1]);
                        m_wordRow.RemoveAt(wordIdx + 1);
                    }
                }
                while (wordIdx < m_wordRow.Count - 1);
            }
        }
    }

    class FormattedWordRowCollection : Collection<FormattedWordRow>
    {
        internal FormattedWordRowCollection()
            : base()
        {
        }

        /// <summary>
        /// Plain sum of row heights, with no paragraph spacing or line spacing.
        /// </summary>
        internal double ShowTemplate
        {
            get
            {
                double height = 0;
                for (int wordRowIndex = 0; wordRowIndex < base.Count; wordRowIndex++)
                {
                    height += base[wordRowIndex].ListAspect;
                }
                return height;
            }
        }
    }
}
