namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents a column of a flow table.
    /// </summary>
    public class PdfFlowTableColumn
    {
        private double m_width;
        private bool m_widthIsRelativeToTable;

        /// <summary>
        /// Initializes a new instance of the PdfFlowTableColumn class.
        /// </summary>
        public PdfFlowTableColumn()
        {
        }

        /// <summary>
        /// Gets or sets the column width, in points or, when relative, in percent of the table
        /// width; 0 shares the width left by the other columns.
        /// </summary>
        public double Width
        {
            get { return m_width; }
            set { m_width = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether Width is a percentage of the table width.
        /// </summary>
        public bool WidthIsRelativeToTable
        {
            get { return m_widthIsRelativeToTable; }
            set { m_widthIsRelativeToTable = value; }
        }
    }
}
