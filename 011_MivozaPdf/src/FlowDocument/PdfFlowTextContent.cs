using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.FormattedContent;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents formatted text flow document content; it is split by lines across pages.
    /// </summary>
    public class PdfFlowTextContent : PdfFlowContent
    {
        protected PdfFormattedContent formattedContent;

        /// <summary>
        /// The lines not yet placed by the layout in progress.
        /// </summary>
        private PdfFormattedContent m_remainingContent;

        /// <summary>
        /// The lines placed by the last layout call, drawn by Draw.
        /// </summary>
        private PdfFormattedContent m_placedContent;

        /// <summary>
        /// Layout calls since BeginLayout that placed lines; the first one places the top margins.
        /// </summary>
        private int m_pageCount;

        /// <summary>
        /// Layout calls in a row that placed no line; a second one means a line is taller than a
        /// page.
        /// </summary>
        private int m_failedCount;

        /// <summary>
        /// Initializes a new instance of the PdfFlowTextContent class.
        /// </summary>
        /// <param name="formattedContent">The formatted text.</param>
        public PdfFlowTextContent(PdfFormattedContent formattedContent)
        {
            this.formattedContent = formattedContent;
        }

        /// <summary>
        /// Gets the height of the content laid out at the given width.
        /// </summary>
        /// <param name="width">Specifies maximum allowed width.</param>
        /// <returns>Content height.</returns>
        public override double GetContentHeight(double width)
        {
            if (widthForContentHeight != width)
            {
                widthForContentHeight = width;
                PdfFormattedContent content = new PdfFormattedContent(formattedContent);
                content.Wrap(TextWidth(width));
                contentHeight = content.Height + OuterMargins.Top + InnerMargins.Top + InnerMargins.Bottom + OuterMargins.Bottom;
            }
            return contentHeight;
        }

        internal override void BeginLayout()
        {
            // The layout works on a copy, so the given content keeps its paragraphs.
            m_remainingContent = new PdfFormattedContent(formattedContent);
            m_placedContent = null;
            m_pageCount = 0;
            m_failedCount = 0;
        }

        private double TextWidth(double width)
        {
            return width - OuterMargins.Left - OuterMargins.Right - InnerMargins.Left - InnerMargins.Right;
        }

        /// <summary>
        /// Places the lines that fit in the available height; returns 1 when the rest of the text
        /// is placed, 0 when lines remain for the next page and -1 when no line fits.
        /// </summary>
        internal override int Layout(double left, double top, double availableWidth, double availableHeight, PdfVisualRectangle[] bounds, ref double usedHeight)
        {
            m_pageCount++;
            usedHeight = 0;

            // Top margins go before the first lines only, bottom margins after the last ones.
            double topMargins = m_pageCount == 1 ? OuterMargins.Top + InnerMargins.Top : 0;
            double bottomMargins = InnerMargins.Bottom + OuterMargins.Bottom;
            double textWidth = TextWidth(availableWidth);

            m_placedContent = m_remainingContent.SplitByBox(textWidth, availableHeight - topMargins - bottomMargins, true);
            int placedLines = m_placedContent != null ? m_placedContent.WordRows.Count : 0;
            int remainingLines = m_remainingContent.WordRows != null ? m_remainingContent.WordRows.Count : 0;

            if (placedLines == 0 && remainingLines > 0)
            {
                // A line that did not fit on a fresh page never will.
                if (++m_failedCount > 1)
                {
                    throw new PdfInvalidFlowLayoutException("Text layout cannot be performed because a line cannot be fitted in the available space.");
                }
                m_pageCount--;
                return -1;
            }
            m_failedCount = 0;

            double textHeight = placedLines > 0 ? m_placedContent.Height : 0;
            if (remainingLines > 0)
            {
                bottomMargins = 0;
            }

            bounds[0].Left = left + OuterMargins.Left + InnerMargins.Left;
            bounds[0].Top = top + topMargins;
            bounds[0].Width = textWidth;
            bounds[0].Height = textHeight;

            bounds[1].Left = left + OuterMargins.Left;
            bounds[1].Top = top + (m_pageCount == 1 ? OuterMargins.Top : 0);
            bounds[1].Width = textWidth + InnerMargins.Left + InnerMargins.Right;
            bounds[1].Height = textHeight + (m_pageCount == 1 ? InnerMargins.Top : 0) + (remainingLines > 0 ? 0 : InnerMargins.Bottom);

            bounds[2].Left = left;
            bounds[2].Top = top;
            bounds[2].Width = availableWidth;
            bounds[2].Height = topMargins + textHeight + bottomMargins;

            usedHeight = bounds[2].Height;

            return remainingLines > 0 ? 0 : 1;
        }

        internal override void Draw(PdfGraphics graphics, double x, double y, double width, double height, PdfVisualRectangle[] bounds)
        {
            if (Background != null)
            {
                graphics.DrawRectangle(Background, bounds[1].Left, bounds[1].Top, bounds[1].Width, bounds[1].Height);
            }

            if (m_placedContent != null && m_placedContent.WordRows.Count > 0)
            {
                graphics.DrawFormattedContent(m_placedContent, bounds[0].Left, bounds[0].Top, bounds[0].Width, 0);
            }
        }
    }
}
