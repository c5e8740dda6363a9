using Mivoza.Pdf.Graphics.FormattedContent;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents a heading of the flow document; headings make the document outline and the
    /// table of contents.
    /// </summary>
    public class PdfFlowHeadingContent : PdfFlowTextContent
    {
        private int m_level;
        private bool m_autoNumber;
        private PdfFlowHeadingContent m_parent;
        private string m_name;
        private PdfPage m_page;
        private int[] m_numbers;

        /// <summary>
        /// Initializes a new instance of the PdfFlowHeadingContent class.
        /// </summary>
        /// <param name="formattedContent">The heading text.</param>
        /// <param name="level">The heading level, 1 for the top level.</param>
        public PdfFlowHeadingContent(PdfFormattedContent formattedContent, int level)
            : base(formattedContent)
        {
            m_level = level;
        }

        /// <summary>
        /// Initializes a new instance of the PdfFlowHeadingContent class as a copy of the source,
        /// with its own copy of the text.
        /// </summary>
        /// <param name="source">The source heading.</param>
        public PdfFlowHeadingContent(PdfFlowHeadingContent source)
            : base(new PdfFormattedContent(source.formattedContent))
        {
            m_level = source.m_level;
            m_autoNumber = source.m_autoNumber;
            m_parent = source.m_parent;
            m_name = source.m_name;
            m_page = source.m_page;
            m_numbers = source.m_numbers;
            InnerMargins = new PdfFlowContentMargins(source.InnerMargins);
            OuterMargins = new PdfFlowContentMargins(source.OuterMargins);
            Background = source.Background;
            DestinationName = source.DestinationName;
        }

        /// <summary>
        /// Gets the heading level.
        /// </summary>
        public int Level
        {
            get { return m_level; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the heading text starts with its number (1.2.1).
        /// </summary>
        public bool AutoNumber
        {
            get { return m_autoNumber; }
            set { m_autoNumber = value; }
        }

        /// <summary>
        /// The nearest earlier heading of a lower level.
        /// </summary>
        internal PdfFlowHeadingContent Attach
        {
            get { return m_parent; }
            set { m_parent = value; }
        }

        /// <summary>
        /// The named destination of the heading.
        /// </summary>
        internal string DisableDrive
        {
            get { return m_name; }
            set { m_name = value; }
        }

        /// <summary>
        /// The page where the heading starts.
        /// </summary>
        internal PdfPage FreeIcon
        {
            get { return m_page; }
            set { m_page = value; }
        }

        /// <summary>
        /// The number of the heading on each level down to its own.
        /// </summary>
        internal int[] LoadRegistry
        {
            get { return m_numbers; }
            set { m_numbers = value; }
        }

        /// <summary>
        /// The heading number as text, for example 2.3.1.
        /// </summary>
        internal string TogglePath
        {
            get { return m_numbers != null ? string.Join(".", m_numbers) : ""; }
        }

        /// <summary>
        /// The heading text.
        /// </summary>
        internal PdfFormattedContent ListPciture
        {
            get { return formattedContent; }
        }

        /// <summary>
        /// Returns the heading text.
        /// </summary>
        public override string ToString()
        {
            return formattedContent.ToString();
        }
    }
}
