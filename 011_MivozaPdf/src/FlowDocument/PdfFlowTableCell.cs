using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents a cell of a flow table.
    /// </summary>
    public abstract class PdfFlowTableCell
    {
        private PdfFlowContentMargins m_innerMargins;
        private PdfFlowContentBorders m_borders;
        private PdfBrush m_background;
        private PdfGraphicAlign m_horizontalAlign;
        private PdfGraphicAlign m_verticalAlign;
        private uint m_colSpan;
        private uint m_rowSpan;
        private PdfFlowTableRow m_row;

        /// <summary>
        /// Height measured by ReduceStore for widthForCellHeight; a new width measures again.
        /// </summary>
        protected double cellHeight;
        protected double widthForCellHeight;

        /// <summary>
        /// Initializes a new instance of the PdfFlowTableCell class.
        /// </summary>
        protected PdfFlowTableCell()
        {
            m_innerMargins = new PdfFlowContentMargins();
            m_colSpan = 1;
            m_rowSpan = 1;
            // No width measures as 0, so the first height request always measures.
            widthForCellHeight = -1;
        }

        /// <summary>
        /// Gets or sets the inner margins of the cell.
        /// </summary>
        public PdfFlowContentMargins InnerMargins
        {
            get { return m_innerMargins; }
            set { m_innerMargins = value; }
        }

        /// <summary>
        /// Gets or sets the cell borders; sides left unset use the table border.
        /// </summary>
        public PdfFlowContentBorders Borders
        {
            get { return m_borders; }
            set { m_borders = value; }
        }

        /// <summary>
        /// Gets or sets the cell background; without one the row background is used.
        /// </summary>
        public PdfBrush Background
        {
            get { return m_background; }
            set { m_background = value; }
        }

        /// <summary>
        /// Gets or sets the horizontal alignment of the cell content.
        /// </summary>
        public PdfGraphicAlign HorizontalAlign
        {
            get { return m_horizontalAlign; }
            set { m_horizontalAlign = value; }
        }

        /// <summary>
        /// Gets or sets the vertical alignment of the cell content.
        /// </summary>
        public PdfGraphicAlign VerticalAlign
        {
            get { return m_verticalAlign; }
            set { m_verticalAlign = value; }
        }

        /// <summary>
        /// Gets or sets the number of columns the cell spans.
        /// </summary>
        public uint ColSpan
        {
            get { return m_colSpan; }
            set { m_colSpan = value; }
        }

        /// <summary>
        /// Gets or sets the number of rows the cell spans.
        /// </summary>
        public uint RowSpan
        {
            get { return m_rowSpan; }
            set { m_rowSpan = value; }
        }

        /// <summary>
        /// Gets the row that holds the cell.
        /// </summary>
        public PdfFlowTableRow Row
        {
            get { return m_row; }
            internal set { m_row = value; }
        }

        internal bool DisableConfig { get; set; }

        internal bool PublishProcess { get; set; }

        internal bool OrderCommand { get; set; }

        /// <summary>
        /// True on a blank fragment that a split left in place of content that did not fit.
        /// </summary>
        internal bool ListImage { get; set; }

        /// <summary>
        /// Whether the cell content can be split across pages; a row splits only when a cell can.
        /// </summary>
        internal virtual bool CloneXmlFile
        {
            get { return true; }
        }

        /// <summary>
        /// Returns a copy of the cell.
        /// </summary>
        internal abstract PdfFlowTableCell AttachPane();

        /// <summary>
        /// Returns a copy of the cell with the same look and no content.
        /// </summary>
        internal abstract PdfFlowTableCell DisposeActivator();

        /// <summary>
        /// Splits the cell at the available height into the part that stays and the rest.
        /// </summary>
        internal abstract PdfFlowTableCell[] FormatClient(double cellWidth, double availableHeight);

        /// <summary>
        /// Draws the cell at the given position and size.
        /// </summary>
        internal abstract void EditSelection(PdfGraphics graphics, int index, double x, double y, double width, double height);

        /// <summary>
        /// Height of an empty cell: its top and bottom margins and the inner halves of the top and
        /// bottom border lines.
        /// </summary>
        internal virtual double ReduceStore(double cellWidth)
        {
            return InnerMargins.Top + InnerMargins.Bottom + HalfWidth(CleanDevice()) + HalfWidth(AllocateMenuItem());
        }

        protected static double HalfWidth(PdfPen pen)
        {
            return pen != null ? pen.Width / 2 : 0;
        }

        /// <summary>
        /// The pen of one side: the cell's own border when that side is set (even to null), else
        /// the table border.
        /// </summary>
        private PdfPen BorderPen(bool sideIsSet, PdfPen sidePen)
        {
            if (sideIsSet)
            {
                return sidePen;
            }

            return (m_row != null && m_row.Table != null) ? m_row.Table.Border : null;
        }

        /// <summary>
        /// Top border pen.
        /// </summary>
        internal PdfPen CleanDevice()
        {
            return BorderPen(m_borders != null && m_borders.ListAspect, m_borders != null ? m_borders.Top : null);
        }

        /// <summary>
        /// Right border pen.
        /// </summary>
        internal PdfPen ProcessStub()
        {
            return BorderPen(m_borders != null && m_borders.OrderContext, m_borders != null ? m_borders.Right : null);
        }

        /// <summary>
        /// Bottom border pen.
        /// </summary>
        internal PdfPen AllocateMenuItem()
        {
            return BorderPen(m_borders != null && m_borders.FormatCondition, m_borders != null ? m_borders.Bottom : null);
        }

        /// <summary>
        /// Left border pen.
        /// </summary>
        internal PdfPen JoinSymbol()
        {
            return BorderPen(m_borders != null && m_borders.CloseDialog, m_borders != null ? m_borders.Left : null);
        }

        /// <summary>
        /// Horizontal alignment of the cell drawn in the given column.
        /// </summary>
        internal PdfGraphicAlign ResolveBookmark(int index)
        {
            return m_horizontalAlign;
        }

        /// <summary>
        /// Vertical alignment of the cell drawn in the given column.
        /// </summary>
        internal PdfGraphicAlign ListPciture(int index)
        {
            return m_verticalAlign;
        }

        /// <summary>
        /// Fills the cell area with the cell background, or the row background when the cell has
        /// none.
        /// </summary>
        internal void ToggleReference(PdfGraphics graphics, int index, double x, double y, double width, double height)
        {
            PdfBrush background = m_background;
            if (background == null && m_row != null)
            {
                background = m_row.Background;
            }

            if (background != null)
            {
                graphics.DrawRectangle(background, x, y, width, height);
            }
        }

        /// <summary>
        /// Draws the border lines of the cell on its edges; a null pen draws no line.
        /// </summary>
        internal void UpdateTreeNode(PdfGraphics graphics, PdfPen top, PdfPen right, PdfPen bottom, PdfPen left, double x, double y, double width, double height)
        {
            if (top != null)
            {
                graphics.DrawLine(top, x, y, x + width, y);
            }
            if (right != null)
            {
                graphics.DrawLine(right, x + width, y, x + width, y + height);
            }
            if (bottom != null)
            {
                graphics.DrawLine(bottom, x, y + height, x + width, y + height);
            }
            if (left != null)
            {
                graphics.DrawLine(left, x, y, x, y + height);
            }
        }
    }
}
