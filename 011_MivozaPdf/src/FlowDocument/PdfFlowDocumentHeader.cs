using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents the flow document header.
    /// </summary>
    public class PdfFlowDocumentHeader
    {
        private PdfFlowContentCollection m_content;
        private double m_topMargin;

        /// <summary>
        /// Initializes a new instance of the PdfFlowDocumentHeader class.
        /// </summary>
        public PdfFlowDocumentHeader()
        {
            // The header content is laid out again on each page that uses this header.
            m_content = new PdfFlowContentCollection();
        }

        /// <summary>
        /// Gets the collection of flow content objects for the header.
        /// </summary>
        public PdfFlowContentCollection Content
        {
            get { return m_content; }
        }

        /// <summary>
        /// Gets or sets a value indicating the top margin of the header in document units.
        /// </summary>
        public double TopMargin
        {
            get { return m_topMargin; }
            // Distance from the top edge of the page to the start of the header. Body content
            // still starts no higher than the page top margin.
            set { m_topMargin = value; }
        }
    }
}
