using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents a flow table cell holding other flow contents, laid out one below the other.
    /// </summary>
    public class PdfFlowTableCompositeCell : PdfFlowTableCell
    {
        private PdfFlowContentCollection m_content;

        /// <summary>
        /// Initializes a new instance of the PdfFlowTableCompositeCell class.
        /// </summary>
        public PdfFlowTableCompositeCell()
        {
            m_content = new PdfFlowContentCollection();
        }

        /// <summary>
        /// Initializes a new instance of the PdfFlowTableCompositeCell class with the look and the
        /// contents of the source cell; the content objects are shared.
        /// </summary>
        /// <param name="source">The source cell.</param>
        public PdfFlowTableCompositeCell(PdfFlowTableCompositeCell source)
            : this()
        {
            for (int i = 0; i < source.m_content.Count; i++)
            {
                m_content.Add(source.m_content[i]);
            }

            this.Background = source.Background;
            this.InnerMargins = new PdfFlowContentMargins(source.InnerMargins);
            if (source.Borders != null)
            {
                this.Borders = new PdfFlowContentBorders(source.Borders);
                this.DisableConfig = source.DisableConfig;
            }
            this.HorizontalAlign = source.HorizontalAlign;
            this.VerticalAlign = source.VerticalAlign;
            this.ColSpan = source.ColSpan;
            this.RowSpan = source.RowSpan;
        }

        /// <summary>
        /// Gets the contents of the cell.
        /// </summary>
        public PdfFlowContentCollection Content
        {
            get { return m_content; }
        }

        /// <summary>
        /// The contents move whole to the next page; they are not split.
        /// </summary>
        internal override bool CloneXmlFile
        {
            get { return false; }
        }

        internal override PdfFlowTableCell AttachPane()
        {
            return new PdfFlowTableCompositeCell(this);
        }

        internal override PdfFlowTableCell DisposeActivator()
        {
            PdfFlowTableCompositeCell cell = new PdfFlowTableCompositeCell(this);
            cell.m_content.Clear();
            return cell;
        }

        private double ContentWidth(double cellWidth)
        {
            return cellWidth - InnerMargins.Left - InnerMargins.Right - HalfWidth(JoinSymbol()) - HalfWidth(ProcessStub());
        }

        internal override double ReduceStore(double cellWidth)
        {
            if (widthForCellHeight != cellWidth)
            {
                widthForCellHeight = cellWidth;
                cellHeight = base.ReduceStore(cellWidth);
                double contentWidth = ContentWidth(cellWidth);
                for (int i = 0; i < m_content.Count; i++)
                {
                    cellHeight += m_content[i].GetContentHeight(contentWidth);
                }
            }

            return cellHeight;
        }

        internal override PdfFlowTableCell[] FormatClient(double cellWidth, double availableHeight)
        {
            // The whole cell stays when it fits, otherwise it moves whole and a blank cell keeps
            // its place.
            bool fits = ReduceStore(cellWidth) < availableHeight;
            PdfFlowTableCompositeCell first = (PdfFlowTableCompositeCell)(fits ? AttachPane() : DisposeActivator());
            PdfFlowTableCompositeCell second = (PdfFlowTableCompositeCell)(fits ? DisposeActivator() : AttachPane());
            first.InnerMargins.Bottom = 0;
            second.InnerMargins.Top = 0;
            (fits ? second : first).ListImage = true;

            return new PdfFlowTableCell[] { first, second };
        }

        internal override void EditSelection(PdfGraphics graphics, int index, double x, double y, double width, double height)
        {
            ToggleReference(graphics, index, x, y, width, height);

            PdfPen top = CleanDevice();
            PdfPen left = JoinSymbol();
            UpdateTreeNode(graphics, top, ProcessStub(), AllocateMenuItem(), left, x, y, width, height);

            double contentLeft = x + InnerMargins.Left + HalfWidth(left);
            double contentTop = y + InnerMargins.Top + HalfWidth(top);
            double contentWidth = ContentWidth(width);
            PdfVisualRectangle[] bounds = { new PdfVisualRectangle(), new PdfVisualRectangle(), new PdfVisualRectangle() };

            for (int i = 0; i < m_content.Count; i++)
            {
                double usedHeight = 0;
                m_content[i].BeginLayout();
                m_content[i].Layout(contentLeft, contentTop, contentWidth, 999999999d, bounds, ref usedHeight);
                m_content[i].Draw(graphics, contentLeft, contentTop, contentWidth, usedHeight, bounds);
                contentTop += usedHeight;
            }
        }
    }
}
