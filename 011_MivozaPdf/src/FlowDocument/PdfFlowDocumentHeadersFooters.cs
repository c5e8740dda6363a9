using Mivoza.Pdf.FlowDocument;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents the headers and footers of the flow document.
    /// </summary>
    public class PdfFlowDocumentHeadersFooters
    {
        private PdfFlowDocumentHeader m_mainHeader;
        private PdfFlowDocumentHeader m_evenPagesHeader;
        private PdfFlowDocumentHeader m_firstPageHeader;

        private PdfFlowDocumentFooter m_mainFooter;
        private PdfFlowDocumentFooter m_evenPagesFooter;
        private PdfFlowDocumentFooter m_firstPageFooter;

        /// <summary>
        /// Initializes a new instance of the PdfFlowDocumentHeadersFooters class.
        /// </summary>
        public PdfFlowDocumentHeadersFooters()
        {
        }

        /// <summary>
        /// Gets or sets a value that indicates primary header of the flow document.
        /// </summary>
        public PdfFlowDocumentHeader MainHeader
        {
            get { return m_mainHeader; }
            set
            {
                // Setting the main header also replaces the even-page and first-page headers. To
                // keep a different even or first header, set it after MainHeader.
                m_mainHeader = value;
                m_evenPagesHeader = value;
                m_firstPageHeader = value;
            }
        }

        /// <summary>
        /// Gets or sets a value that indicates header on the even pages of the flow document.
        /// </summary>
        public PdfFlowDocumentHeader EvenPagesHeader
        {
            // Used for pages at odd indexes, which are pages 2, 4 and so on.
            get { return m_evenPagesHeader; }
            set { m_evenPagesHeader = value; }
        }

        /// <summary>
        /// Gets or sets a value that indicates header on the first page of the flow document.
        /// </summary>
        public PdfFlowDocumentHeader FirstPageHeader
        {
            get { return m_firstPageHeader; }
            set { m_firstPageHeader = value; }
        }

        /// <summary>
        /// Gets or sets a value that indicates main footer of the flow document.
        /// </summary>
        public PdfFlowDocumentFooter MainFooter
        {
            get { return m_mainFooter; }
            set
            {
                // Setting the main footer also replaces the even-page and first-page footers, so
                // set those after MainFooter.
                m_mainFooter = value;
                m_evenPagesFooter = value;
                m_firstPageFooter = value;
            }
        }

        /// <summary>
        /// Gets or sets a value that indicates footer on the even pages of the flow document.
        /// </summary>
        public PdfFlowDocumentFooter EvenPagesFooter
        {
            get { return m_evenPagesFooter; }
            set { m_evenPagesFooter = value; }
        }

        /// <summary>
        /// Gets or sets a value that indicates footer on the first page of the flow document.
        /// </summary>
        public PdfFlowDocumentFooter FirstPageFooter
        {
            get { return m_firstPageFooter; }
            set { m_firstPageFooter = value; }
        }

        /// <summary>
        /// Gets the correct header depending on the page number and other flags.
        /// </summary>
        /// <param name="firstPage">A value indicating whether this is the the first page.</param>
        /// <param name="evenPage">A value indicating whether this is an even page.</param>
        internal PdfFlowDocumentHeader GetHeader(bool firstPage, bool evenPage)
        {
            // The first-page choice is checked before the even-page choice. A null result means no
            // header is drawn on that page.
            PdfFlowDocumentHeader header = m_mainHeader;

            if (firstPage)
            {
                header = m_firstPageHeader;
            }
            else
            {
                if (evenPage)
                {
                    header = m_evenPagesHeader;
                }
            }

            return header;
        }

        /// <summary>
        /// Gets the correct footer depending on the page number and other flags.
        /// </summary>
        /// <param name="firstPage">A value indicating whether this is the the first page.</param>
        /// <param name="evenPage">A value indicating whether this is an even page.</param>
        internal PdfFlowDocumentFooter GetFooter(bool firstPage, bool evenPage)
        {
            // The first-page choice is checked before the even-page choice. A null result means no
            // footer is drawn on that page.
            PdfFlowDocumentFooter footer = m_mainFooter;

            if (firstPage)
            {
                footer = m_firstPageFooter;
            }
            else
            {
                if (evenPage)
                {
                    footer = m_evenPagesFooter;
                }
            }

            return footer;
        }
    }
}
