namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents the page settings the flow document uses for new pages.
    /// </summary>
    public class PdfFlowPageDefaults
    {
        private double m_width;
        private double m_height;
        private int m_rotation;
        private PdfFlowContentMargins m_margins;

        /// <summary>
        /// Initializes a new instance of the PdfFlowPageDefaults class: a Letter page (612 x 792
        /// points) with one inch margins.
        /// </summary>
        public PdfFlowPageDefaults()
        {
            m_width = 612;
            m_height = 792;
            m_margins = new PdfFlowContentMargins(72);
        }

        /// <summary>
        /// Initializes a new instance of the PdfFlowPageDefaults class as a copy of the source; the
        /// margins are copied too.
        /// </summary>
        public PdfFlowPageDefaults(PdfFlowPageDefaults source)
        {
            m_width = source.m_width;
            m_height = source.m_height;
            m_rotation = source.m_rotation;
            m_margins = new PdfFlowContentMargins(source.m_margins);
        }

        /// <summary>
        /// Gets or sets the page width.
        /// </summary>
        public double Width
        {
            get { return m_width; }
            set { m_width = value; }
        }

        /// <summary>
        /// Gets or sets the page height.
        /// </summary>
        public double Height
        {
            get { return m_height; }
            set { m_height = value; }
        }

        /// <summary>
        /// Gets or sets the page rotation.
        /// </summary>
        public int Rotation
        {
            get { return m_rotation; }
            set { m_rotation = value; }
        }

        /// <summary>
        /// Gets the page margins.
        /// </summary>
        public PdfFlowContentMargins Margins
        {
            get { return m_margins; }
        }
    }
}
