using System;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Provides data for the page events of the flow document.
    /// </summary>
    public class PdfFlowPageEventArgs : EventArgs
    {
        private PdfPage m_page;

        internal PdfFlowPageEventArgs(PdfPage page)
        {
            m_page = page;
        }

        /// <summary>
        /// Gets the page.
        /// </summary>
        public PdfPage Page
        {
            get { return m_page; }
        }
    }

    /// <summary>
    /// Provides data for the PageCreated event; a handler may change the defaults of the new page.
    /// </summary>
    public class PdfFlowPageCreatedEventArgs : PdfFlowPageEventArgs
    {
        private PdfFlowPageDefaults m_pageDefaults;

        internal PdfFlowPageCreatedEventArgs(PdfPage page, PdfFlowPageDefaults pageDefaults)
            : base(page)
        {
            m_pageDefaults = pageDefaults;
        }

        /// <summary>
        /// Gets the page defaults of the new page.
        /// </summary>
        public PdfFlowPageDefaults PageDefaults
        {
            get { return m_pageDefaults; }
        }
    }
}
