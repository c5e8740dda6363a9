using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents the default settings of a flow document.
    /// </summary>
    public class PdfFlowDocumentDefaults
    {
        private PdfFlowPageDefaults m_pageDefaults;

        /// <summary>
        /// Initializes a new instance of the PdfFlowDocumentDefaults class.
        /// </summary>
        public PdfFlowDocumentDefaults()
        {
            // The page defaults object is created once; the flow document copies it for every new
            // page.
            m_pageDefaults = new PdfFlowPageDefaults();
        }

        /// <summary>
        /// Gets a value that stores page default for the flow document.
        /// </summary>
        public PdfFlowPageDefaults PageDefaults
        {
            get { return m_pageDefaults; }
        } // PageDefaults
    }
}
