using System.Collections.Generic;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents the settings of the table of contents of a flow document.
    /// </summary>
    public class PdfFlowDocumentTOCSettings
    {
        private bool m_generateDocumentOutline;
        private bool m_generateContentsPage;
        private int m_maxHeadingLevelForDocumentOutline;
        private int m_maxHeadingLevelForContentsPage;
        private PdfFlowContent m_contentsTitle;
        private PdfFont m_contentsTextFont;
        private PdfBrush m_contentsTextColor;
        private char m_contentsEntryFiller;
        private double m_contentsHeadingIndent;
        private int m_contentsPagePosition;
        private Dictionary<PdfPage, string> m_contentsPageNumbers;

        /// <summary>
        /// Initializes a new instance of the PdfFlowDocumentTOCSettings class: outline and contents
        /// page for all heading levels, the contents at the end in Helvetica 10 with dot fillers.
        /// </summary>
        public PdfFlowDocumentTOCSettings()
        {
            m_generateDocumentOutline = true;
            m_generateContentsPage = true;
            m_contentsTextFont = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            m_contentsTextColor = new PdfBrush(PdfRgbColor.Black);
            m_contentsEntryFiller = '.';
            m_contentsHeadingIndent = 10;
            m_contentsPagePosition = -1;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the headings make the document outline.
        /// </summary>
        public bool GenerateDocumentOutline
        {
            get { return m_generateDocumentOutline; }
            set { m_generateDocumentOutline = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether a contents page is made.
        /// </summary>
        public bool GenerateContentsPage
        {
            get { return m_generateContentsPage; }
            set { m_generateContentsPage = value; }
        }

        /// <summary>
        /// Gets or sets the deepest heading level in the outline; 0 takes all levels.
        /// </summary>
        public int MaxHeadingLevelForDocumentOutline
        {
            get { return m_maxHeadingLevelForDocumentOutline; }
            set { m_maxHeadingLevelForDocumentOutline = value; }
        }

        /// <summary>
        /// Gets or sets the deepest heading level on the contents page; 0 takes all levels.
        /// </summary>
        public int MaxHeadingLevelForContentsPage
        {
            get { return m_maxHeadingLevelForContentsPage; }
            set { m_maxHeadingLevelForContentsPage = value; }
        }

        /// <summary>
        /// Gets or sets the content placed above the contents entries.
        /// </summary>
        public PdfFlowContent ContentsTitle
        {
            get { return m_contentsTitle; }
            set { m_contentsTitle = value; }
        }

        /// <summary>
        /// Gets or sets the font of the contents entries.
        /// </summary>
        public PdfFont ContentsTextFont
        {
            get { return m_contentsTextFont; }
            set { m_contentsTextFont = value; }
        }

        /// <summary>
        /// Gets or sets the color of the contents entries.
        /// </summary>
        public PdfBrush ContentsTextColor
        {
            get { return m_contentsTextColor; }
            set { m_contentsTextColor = value; }
        }

        /// <summary>
        /// Gets or sets the character that fills the space between an entry and its page number.
        /// </summary>
        public char ContentsEntryFiller
        {
            get { return m_contentsEntryFiller; }
            set { m_contentsEntryFiller = value; }
        }

        /// <summary>
        /// Gets or sets the indentation added for each heading level below 1.
        /// </summary>
        public double ContentsHeadingIndent
        {
            get { return m_contentsHeadingIndent; }
            set { m_contentsHeadingIndent = value; }
        }

        /// <summary>
        /// Gets or sets the page index where the contents pages go; negative puts them at the end.
        /// </summary>
        public int ContentsPagePosition
        {
            get { return m_contentsPagePosition; }
            set { m_contentsPagePosition = value; }
        }

        /// <summary>
        /// Gets or sets the texts shown instead of the page numbers of headings on the given pages.
        /// </summary>
        public Dictionary<PdfPage, string> ContentsPageNumbers
        {
            get { return m_contentsPageNumbers; }
            set { m_contentsPageNumbers = value; }
        }
    }
}
