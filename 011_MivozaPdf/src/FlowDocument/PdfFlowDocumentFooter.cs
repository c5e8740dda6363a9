using Mivoza.Pdf.FlowDocument;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents the flow document footer.
    /// </summary>
    public class PdfFlowDocumentFooter
    {
        private PdfFlowContentCollection m_content;
        private double m_bottomMargin;

        /// <summary>
        /// Initializes a new instance of the PdfFlowDocumentFooter class.
        /// </summary>
        public PdfFlowDocumentFooter()
        {
            // The footer content is laid out again on each page that uses this footer.
            m_content = new PdfFlowContentCollection();
        }

        /// <summary>
        /// Gets the collection of flow content objects for the footer.
        /// </summary>
        public PdfFlowContentCollection Content
        {
            get { return m_content; }
        }

        /// <summary>
        /// Gets or sets a value indicating the bottom margin of the footer in document units.
        /// </summary>
        public double BottomMargin
        {
            get { return m_bottomMargin; }
            // Distance from the bottom edge of the page to the end of the footer content.
            set { m_bottomMargin = value; }
        }
    }
}
