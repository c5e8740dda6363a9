using System;
using System.Collections.Generic;
using System.IO;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Core.Security;
using Mivoza.Pdf.Destinations;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.FormattedContent;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents a document whose content flows automatically from page to page.
    /// </summary>
    public class PdfFlowDocument : PdfDocument
    {
        /// <summary>
        /// All pages are built in this fixed document; the flow document forwards its
        /// document-level properties to it and saves through it.
        /// </summary>
        private PdfFixedDocument m_fixedDocument;
        private PdfFlowDocumentDefaults m_documentDefaults;
        private PdfFlowPageDefaults m_pageDefaults;
        private PdfPage m_currentPage;
        /// <summary>
        /// True once the current page has had CompletePage run, so Save, CloseCurrentPage and
        /// StartNewPage never complete the same page twice.
        /// </summary>
        private bool m_pageCompleted;
        /// <summary>
        /// Vertical position, measured from the top of the page, where the next content is placed.
        /// </summary>
        private double m_currentY;
        private List<PdfFlowHeadingContent> m_headings;
        private PdfFlowDocumentHeadersFooters m_headersFooters;

        /// <summary>
        /// Initializes a new instance of the PdfFlowDocument class.
        /// </summary>
        public PdfFlowDocument() : this(new PdfFlowDocumentDefaults())
        {
        }

        /// <summary>
        /// Initializes a new instance of the PdfFlowDocument class with the given defaults.
        /// </summary>
        /// <param name="documentDefaults">The default settings of the document.</param>
        public PdfFlowDocument(PdfFlowDocumentDefaults documentDefaults)
        {
            if (documentDefaults == null)
            {
                throw new ArgumentNullException("documentDefaults");
            }

            m_documentDefaults = documentDefaults;
            m_fixedDocument = new PdfFixedDocument();
            // A copy, so page-level changes made by PageCreated handlers do not alter the document
            // defaults.
            m_pageDefaults = new PdfFlowPageDefaults(documentDefaults.PageDefaults);
            m_headings = new List<PdfFlowHeadingContent>();
            m_headersFooters = new PdfFlowDocumentHeadersFooters();
        }

        /// <summary>
        /// Gets the width available for content on the current page.
        /// </summary>
        private double AvailableWidth
        {
            // Example: a 612 wide page with 72 left and right margins leaves 468 for content.
            get { return m_currentPage.Width - m_pageDefaults.Margins.Left - m_pageDefaults.Margins.Right; }
        }

        /// <summary>
        /// Gets the height still available for content on the current page.
        /// </summary>
        private double AvailableHeight
        {
            // Example: a page 792 high, with the cursor at 100 and a bottom margin of 72, leaves
            // 620.
            get { return m_currentPage.Height - m_currentY - m_pageDefaults.Margins.Bottom; }
        }

        /// <summary>
        /// Occurs when a new page has been created.
        /// </summary>
        public event EventHandler<PdfFlowPageCreatedEventArgs> PageCreated;

        /// <summary>
        /// Occurs when a page has been completed.
        /// </summary>
        public event EventHandler<PdfFlowPageEventArgs> PageCompleted;

        /// <summary>
        /// Occurs before a content object is drawn on the page.
        /// </summary>
        public event EventHandler<PdfFlowContentDrawEventArgs> BeforeContentDraw;

        /// <summary>
        /// Occurs after a content object has been drawn on the page.
        /// </summary>
        public event EventHandler<PdfFlowContentDrawEventArgs> AfterContentDraw;

        /// <summary>
        /// Gets or sets the PDF version of the document.
        /// </summary>
        public PdfVersion PdfVersion
        {
            get { return m_fixedDocument.PdfVersion; }
            set { m_fixedDocument.PdfVersion = value; }
        }

        /// <summary>
        /// Gets or sets the version extension of the document.
        /// </summary>
        public PdfVersionExtension VersionExtension
        {
            get { return m_fixedDocument.VersionExtension; }
            set { m_fixedDocument.VersionExtension = value; }
        }

        /// <summary>
        /// Gets the outline of the document.
        /// </summary>
        public PdfOutlineItemCollection Outline
        {
            get { return m_fixedDocument.Outline; }
        }

        /// <summary>
        /// Gets the document level JavaScript blocks.
        /// </summary>
        public PdfJavaScriptBlockCollection JavaScriptBlocks
        {
            get { return m_fixedDocument.JavaScriptBlocks; }
        }

        /// <summary>
        /// Gets the file attachments of the document.
        /// </summary>
        public PdfDocumentFileAttachmentCollection FileAttachments
        {
            get { return m_fixedDocument.FileAttachments; }
        }

        /// <summary>
        /// Gets or sets the output intents of the document.
        /// </summary>
        public PdfOutputIntentCollection OutputIntents
        {
            get { return m_fixedDocument.OutputIntents; }
            set { m_fixedDocument.OutputIntents = value; }
        }

        /// <summary>
        /// Gets the page labeling ranges of the document.
        /// </summary>
        public PdfPageLabelingRangeCollection PageLabelingRanges
        {
            get { return m_fixedDocument.PageLabelingRanges; }
        }

        /// <summary>
        /// Gets or sets the XMP metadata of the document.
        /// </summary>
        public PdfXmpMetadata XmpMetadata
        {
            get { return m_fixedDocument.XmpMetadata; }
            set { m_fixedDocument.XmpMetadata = value; }
        }

        /// <summary>
        /// Gets or sets the action executed when the document is opened.
        /// </summary>
        public PdfAction OpenAction
        {
            get { return m_fixedDocument.OpenAction; }
            set { m_fixedDocument.OpenAction = value; }
        }

        /// <summary>
        /// Gets or sets the action executed before the document is closed.
        /// </summary>
        public PdfJavaScriptAction BeforeCloseAction
        {
            get { return m_fixedDocument.BeforeCloseAction; }
            set { m_fixedDocument.BeforeCloseAction = value; }
        }

        /// <summary>
        /// Gets or sets the action executed before the document is saved.
        /// </summary>
        public PdfJavaScriptAction BeforeSaveAction
        {
            get { return m_fixedDocument.BeforeSaveAction; }
            set { m_fixedDocument.BeforeSaveAction = value; }
        }

        /// <summary>
        /// Gets or sets the action executed after the document is saved.
        /// </summary>
        public PdfJavaScriptAction AfterSaveAction
        {
            get { return m_fixedDocument.AfterSaveAction; }
            set { m_fixedDocument.AfterSaveAction = value; }
        }

        /// <summary>
        /// Gets or sets the action executed before the document is printed.
        /// </summary>
        public PdfJavaScriptAction BeforePrintAction
        {
            get { return m_fixedDocument.BeforePrintAction; }
            set { m_fixedDocument.BeforePrintAction = value; }
        }

        /// <summary>
        /// Gets or sets the action executed after the document is printed.
        /// </summary>
        public PdfJavaScriptAction AfterPrintAction
        {
            get { return m_fixedDocument.AfterPrintAction; }
            set { m_fixedDocument.AfterPrintAction = value; }
        }

        /// <summary>
        /// Gets or sets the document information.
        /// </summary>
        public PdfDocumentInformation DocumentInformation
        {
            get { return m_fixedDocument.DocumentInformation; }
            set { m_fixedDocument.DocumentInformation = value; }
        }

        /// <summary>
        /// Gets or sets the viewer preferences.
        /// </summary>
        public PdfViewerPreferences ViewerPreferences
        {
            get { return m_fixedDocument.ViewerPreferences; }
            set { m_fixedDocument.ViewerPreferences = value; }
        }

        /// <summary>
        /// Gets or sets the display mode of the document.
        /// </summary>
        public PdfDisplayMode DisplayMode
        {
            get { return m_fixedDocument.DisplayMode; }
            set { m_fixedDocument.DisplayMode = value; }
        }

        /// <summary>
        /// Gets or sets the page layout of the document.
        /// </summary>
        public PdfPageLayout PageLayout
        {
            get { return m_fixedDocument.PageLayout; }
            set { m_fixedDocument.PageLayout = value; }
        }

        /// <summary>
        /// Gets the headers and footers of the document.
        /// </summary>
        public PdfFlowDocumentHeadersFooters HeadersFooters
        {
            get { return m_headersFooters; }
        }

        /// <summary>
        /// Creates a new page at the given position and makes it the current page.
        /// </summary>
        private void CreatePage(int pageIndex)
        {
            // Fresh copy of the document page defaults for every page, so a handler's changes
            // apply only to the page being created.
            m_pageDefaults = new PdfFlowPageDefaults(m_documentDefaults.PageDefaults);
            m_currentPage = new PdfPage();
            // Inserted before the size is set, so DrawHeaderFooter can find the page's index in
            // the collection.
            m_fixedDocument.Pages.Insert(pageIndex, m_currentPage);
            m_currentPage.Width = m_pageDefaults.Width;
            m_currentPage.Height = m_pageDefaults.Height;
            m_currentPage.Rotation = m_pageDefaults.Rotation;

            EventHandler<PdfFlowPageCreatedEventArgs> pageCreated = PageCreated;
            if (pageCreated != null)
            {
                // Values from before the handler runs, so the code can tell which properties the
                // handler set on the page itself.
                double width = m_currentPage.Width;
                double height = m_currentPage.Height;
                int rotation = m_currentPage.Rotation;

                pageCreated(this, new PdfFlowPageCreatedEventArgs(m_currentPage, m_pageDefaults));

                // Page properties left untouched by the handler follow the updated page defaults.
                if (width == m_currentPage.Width)
                {
                    m_currentPage.Width = m_pageDefaults.Width;
                }
                if (height == m_currentPage.Height)
                {
                    m_currentPage.Height = m_pageDefaults.Height;
                }
                if (rotation == m_currentPage.Rotation)
                {
                    m_currentPage.Rotation = m_pageDefaults.Rotation;
                }
            }

            // The cursor starts at the top margin; DrawHeaderFooter may move it below a header.
            m_currentY = m_pageDefaults.Margins.Top;
            m_pageCompleted = false;
            // Runs after the handler, so the header and footer use the final page size and
            // margins.
            DrawHeaderFooter(m_currentPage);
        }

        /// <summary>
        /// Completes the current page.
        /// </summary>
        private void CompletePage()
        {
            m_pageCompleted = true;

            EventHandler<PdfFlowPageEventArgs> pageCompleted = PageCompleted;
            if (pageCompleted != null)
            {
                pageCompleted(this, new PdfFlowPageEventArgs(m_currentPage));
            }

            // Runs after PageCompleted, so the handler can still draw on the page.
            m_currentPage.Graphics.Compress();
        }

        /// <summary>
        /// Draws the footer and the header that apply to the given page.
        /// </summary>
        private void DrawHeaderFooter(PdfPage page)
        {
            // Index 0 is the first page; odd indexes are pages 2, 4 and so on, which are counted
            // as even pages.
            int pageIndex = m_fixedDocument.Pages.IndexOf(page);
            bool firstPage = pageIndex == 0;
            bool evenPage = pageIndex % 2 == 1;

            PdfFlowDocumentFooter footer = m_headersFooters.GetFooter(firstPage, evenPage);
            if (footer != null)
            {
                // The footer lays out against its own bottom margin; the page margin is restored
                // once the footer is drawn.
                double bottomMargin = m_pageDefaults.Margins.Bottom;
                m_pageDefaults.Margins.Bottom = footer.BottomMargin;

                double footerHeight = 0;
                for (int i = 0; i < footer.Content.Count; i++)
                {
                    footerHeight += footer.Content[i].GetContentHeight(AvailableWidth);
                }

                // The footer is placed so it ends just above its bottom margin, less a small 0.2
                // allowance. Example: page 792, margin 20, content 30 gives a start of 741.8.
                m_currentY = page.Height - footer.BottomMargin - footerHeight - 0.2;
                for (int i = 0; i < footer.Content.Count; i++)
                {
                    // AddContent can create a new page if the footer content does not fit in the
                    // space left.
                    AddContent(footer.Content[i]);
                }

                m_pageDefaults.Margins.Bottom = bottomMargin;
                m_currentY = m_pageDefaults.Margins.Top;
            }

            PdfFlowDocumentHeader header = m_headersFooters.GetHeader(firstPage, evenPage);
            if (header != null)
            {
                m_currentY = header.TopMargin;
                for (int i = 0; i < header.Content.Count; i++)
                {
                    AddContent(header.Content[i]);
                }

                // Body content never starts above the page top margin, even when the header is
                // shorter than that margin.
                if (m_currentY < m_pageDefaults.Margins.Top)
                {
                    m_currentY = m_pageDefaults.Margins.Top;
                }
            }
        }

        /// <summary>
        /// Computes the number of the heading and prepends it to the heading text.
        /// </summary>
        private void AutoNumberHeading(PdfFlowHeadingContent heading)
        {
            // The heading was already added to m_headings, so the search starts at the entry
            // before it.
            int index = m_headings.Count - 2;
            bool sameLevelFound = false;
            bool parentFound = false;

            for (; index >= 0; index--)
            {
                if (m_headings[index].Level == heading.Level && m_headings[index].AutoNumber)
                {
                    sameLevelFound = true;
                    break;
                }
                if (m_headings[index].Level < heading.Level)
                {
                    parentFound = true;
                    break;
                }
            }

            // One counter for each level, down to the heading's own level.
            heading.LoadRegistry = new int[heading.Level];
            if (parentFound || sameLevelFound)
            {
                // A parent copies its shorter numbers and fills the deeper levels with 1: after
                // 2.3, a level 4 heading becomes 2.3.1.1.
                int[] previousNumbers = m_headings[index].LoadRegistry;
                Array.Copy(previousNumbers, heading.LoadRegistry, previousNumbers.Length);
                if (parentFound)
                {
                    for (int i = previousNumbers.Length; i < heading.LoadRegistry.Length; i++)
                    {
                        heading.LoadRegistry[i] = 1;
                    }
                }
                else
                {
                    // A sibling copies the previous numbers and increments the last one: 2.3
                    // becomes 2.4.
                    heading.LoadRegistry[heading.Level - 1]++;
                }
            }
            else
            {
                // With no earlier heading to follow, every level starts at 1, for example 1.1 for
                // a first level 2 heading.
                for (int i = 0; i < heading.LoadRegistry.Length; i++)
                {
                    heading.LoadRegistry[i] = 1;
                }
            }

            // The number block copies the first block of the first paragraph, so it keeps that
            // block's formatting.
            PdfFormattedTextBlock numberBlock = new PdfFormattedTextBlock(heading.ListPciture.Paragraphs[0].Blocks[0] as PdfFormattedTextBlock);
            numberBlock.Text = heading.TogglePath + " ";
            heading.ListPciture.Paragraphs[0].Blocks.Insert(0, numberBlock);
        }

        /// <summary>
        /// Builds the document outline from the headings.
        /// </summary>
        private void GenerateDocumentOutline(PdfFlowDocumentTOCSettings tocSettings)
        {
            Dictionary<PdfFlowHeadingContent, PdfOutlineItem> outlineItems = new Dictionary<PdfFlowHeadingContent, PdfOutlineItem>();

            for (int i = 0; i < m_headings.Count; i++)
            {
                PdfFlowHeadingContent heading = m_headings[i];
                // A limit of 0 means every heading level goes into the outline.
                if (heading.Level <= tocSettings.MaxHeadingLevelForDocumentOutline || tocSettings.MaxHeadingLevelForDocumentOutline == 0)
                {
                    PdfOutlineItemCollection parentItems = m_fixedDocument.Outline;

                    PdfOutlineItem item = new PdfOutlineItem();
                    item.Title = heading.ToString();
                    PdfNamedDestination destination = new PdfNamedDestination();
                    destination.Name = heading.DisableDrive;
                    item.Destination = destination;

                    if (heading.Attach != null)
                    {
                        // The parent's item always exists, because the parent is earlier in
                        // m_headings and has a lower level, so it passed the level filter first.
                        parentItems = outlineItems[heading.Attach].Items;
                    }

                    parentItems.Add(item);
                    outlineItems[heading] = item;
                }
            }

            outlineItems.Clear();
        }

        /// <summary>
        /// Checks whether the heading is included in the contents page.
        /// </summary>
        private static bool IsInContentsPage(PdfFlowHeadingContent heading, PdfFlowDocumentTOCSettings tocSettings)
        {
            return heading.Level <= tocSettings.MaxHeadingLevelForContentsPage || tocSettings.MaxHeadingLevelForContentsPage == 0;
        }

        /// <summary>
        /// Creates the contents page paragraph for a heading.
        /// </summary>
        private static PdfFormattedParagraph CreateContentsEntry(PdfFlowHeadingContent heading, PdfFlowDocumentTOCSettings tocSettings, int pageNumber, PdfGoToAction action)
        {
            PdfFormattedTextBlock titleBlock = new PdfFormattedTextBlock(heading.ListPciture.ToString(), tocSettings.ContentsTextFont);
            titleBlock.TextColor = tocSettings.ContentsTextColor;
            if (action != null)
            {
                titleBlock.Action = action;
            }

            // A ContentsPageNumbers entry keyed by the heading's page replaces the computed
            // number.
            string pageText = string.Format("{0}", pageNumber);
            if (tocSettings.ContentsPageNumbers != null && tocSettings.ContentsPageNumbers.ContainsKey(heading.FreeIcon))
            {
                pageText = tocSettings.ContentsPageNumbers[heading.FreeIcon];
            }

            TabTextBlock pageBlock = new TabTextBlock(pageText, tocSettings.ContentsTextFont);
            pageBlock.TextColor = tocSettings.ContentsTextColor;
            pageBlock.UnregisterDevice = tocSettings.ContentsEntryFiller;
            if (action != null)
            {
                pageBlock.Action = action;
            }

            PdfFormattedParagraph paragraph = new PdfFormattedParagraph();
            paragraph.Blocks.Add(titleBlock);
            paragraph.Blocks.Add(pageBlock);
            // Each level below 1 adds one ContentsHeadingIndent of left indentation.
            paragraph.LeftIndentation = (heading.Level - 1) * tocSettings.ContentsHeadingIndent;
            paragraph.SpacingAfter = 3;

            return paragraph;
        }

        /// <summary>
        /// Builds the contents pages and inserts them at the requested position.
        /// </summary>
        private void GenerateContentsPage(PdfFlowDocumentTOCSettings tocSettings)
        {
            // Contents pages are built with the normal page-creation path; the layout state is
            // restored afterwards so later AddContent calls continue where they were.
            PdfPage savedPage = m_currentPage;
            PdfFlowPageDefaults savedPageDefaults = m_pageDefaults;
            double savedY = m_currentY;
            bool savedPageCompleted = m_pageCompleted;

            if (m_headings.Count > 0)
            {
                // First pass: lay out the contents at the end to find out how many pages it takes.
                int firstContentsPage = m_fixedDocument.Pages.Count;
                // First pass: the contents are laid out at the end only to count their pages, then
                // those pages are removed.
                CreatePage(m_fixedDocument.Pages.Count);

                PdfFormattedContent contents = new PdfFormattedContent();
                for (int i = 0; i < m_headings.Count; i++)
                {
                    if (IsInContentsPage(m_headings[i], tocSettings))
                    {
                        int pageNumber = m_fixedDocument.Pages.IndexOf(m_headings[i].FreeIcon) + 1;
                        contents.Paragraphs.Add(CreateContentsEntry(m_headings[i], tocSettings, pageNumber, null));
                    }
                }

                if (tocSettings.ContentsTitle != null)
                {
                    AddContent(tocSettings.ContentsTitle);
                }
                AddContent(new PdfFlowTextContent(contents));
                CompletePage();

                int contentsPageCount = m_fixedDocument.Pages.Count - firstContentsPage;
                while (firstContentsPage < m_fixedDocument.Pages.Count)
                {
                    m_fixedDocument.Pages.RemoveAt(firstContentsPage);
                }

                // Second pass: lay out the contents at their final position with links and page numbers.
                int contentsPosition = tocSettings.ContentsPagePosition;
                // A position that is negative or past the last page puts the contents at the end.
                if (tocSettings.ContentsPagePosition < 0 || tocSettings.ContentsPagePosition >= m_fixedDocument.Pages.Count)
                {
                    contentsPosition = m_fixedDocument.Pages.Count;
                }
                CreatePage(contentsPosition);

                contents = new PdfFormattedContent();
                for (int i = 0; i < m_headings.Count; i++)
                {
                    if (IsInContentsPage(m_headings[i], tocSettings))
                    {
                        PdfNamedDestination destination = new PdfNamedDestination();
                        destination.Name = m_headings[i].DisableDrive;
                        PdfGoToAction action = new PdfGoToAction();
                        action.Destination = destination;

                        int pageNumber = m_fixedDocument.Pages.IndexOf(m_headings[i].FreeIcon);
                        // Headings on pages after the insert point shift by the number of contents
                        // pages. Example: with 2 contents pages inserted at 1, a heading at index
                        // 3 is shown as page 5.
                        if (pageNumber > contentsPosition)
                        {
                            pageNumber += contentsPageCount;
                        }
                        else
                        {
                            pageNumber++;
                        }

                        contents.Paragraphs.Add(CreateContentsEntry(m_headings[i], tocSettings, pageNumber, action));
                    }
                }

                if (tocSettings.ContentsTitle != null)
                {
                    AddContent(tocSettings.ContentsTitle);
                }
                AddContent(new PdfFlowTextContent(contents));
                CompletePage();
            }

            m_currentPage = savedPage;
            m_pageDefaults = savedPageDefaults;
            m_currentY = savedY;
            m_pageCompleted = savedPageCompleted;
        }

        /// <summary>
        /// Adds a named destination to the current position on the current page.
        /// </summary>
        private void AddNamedDestination(string name)
        {
            PdfPageDirectDestination pageDestination = new PdfPageDirectDestination();
            pageDestination.Page = m_currentPage;
            pageDestination.ZoomMode = PdfDestinationZoomMode.XYZ;
            pageDestination.Left = 0;
            pageDestination.Top = m_currentY;
            pageDestination.Zoom = 0;

            PdfNamedDestination namedDestination = new PdfNamedDestination();
            namedDestination.Name = name;
            namedDestination.Destination = pageDestination;
            m_fixedDocument.NamedDestinations.Add(namedDestination);
        }

        /// <summary>
        /// Gets the space available for content on the current page.
        /// </summary>
        /// <returns>The available width and height.</returns>
        public PdfSize GetAvailableSpace()
        {
            return new PdfSize(AvailableWidth, AvailableHeight);
        }

        /// <summary>
        /// Adds a content object to the document, creating new pages as needed.
        /// </summary>
        /// <param name="flowContent">The content to add.</param>
        public void AddContent(PdfFlowContent flowContent)
        {
            if (flowContent == null)
            {
                throw new ArgumentNullException("flowContent");
            }

            if (m_currentPage == null)
            {
                CreatePage(m_fixedDocument.Pages.Count);
            }

            PdfFlowHeadingContent heading = flowContent as PdfFlowHeadingContent;
            if (heading != null)
            {
                for (int i = m_headings.Count - 1; i >= 0; i--)
                {
                    if (m_headings[i].Level < heading.Level)
                    {
                        heading.Attach = m_headings[i];
                        break;
                    }
                }

                m_headings.Add(heading);
                // Unique name for each heading. It is used by the named destination, outline items
                // and contents page links.
                heading.DisableDrive = "HC" + m_headings.Count.ToString();
                if (heading.AutoNumber)
                {
                    AutoNumberHeading(heading);
                }

                // A copy is laid out, so the heading held in m_headings keeps the state it had
                // when added.
                flowContent = new PdfFlowHeadingContent(heading);
            }

            bool destinationAdded = false;
            bool headingDestinationAdded = false;
            int layoutResult = 0;
            double contentHeight = 0;
            PdfVisualRectangle[] bounds = new PdfVisualRectangle[3];
            bounds[0] = new PdfVisualRectangle();
            bounds[1] = new PdfVisualRectangle();
            bounds[2] = new PdfVisualRectangle();

            flowContent.BeginLayout();
            do
            {
                // Returns 1 when the content fits fully, 0 when only part of it fits, and -1 when
                // none of it fits on this page.
                layoutResult = flowContent.Layout(m_pageDefaults.Margins.Left, m_currentY, AvailableWidth, AvailableHeight, bounds, ref contentHeight);

                // 1 - content fully placed, 0 - content partially placed, -1 - nothing fits on this page.
                if (layoutResult == 0 || layoutResult == 1)
                {
                    // A named destination is added only once, on the first page where part of the
                    // content is placed.
                    if (!destinationAdded && flowContent.DestinationName != null && flowContent.DestinationName.Trim() != "")
                    {
                        destinationAdded = true;
                        AddNamedDestination(flowContent.DestinationName);
                    }

                    if (!headingDestinationAdded && heading != null)
                    {
                        headingDestinationAdded = true;
                        // Records the page where the heading starts; the contents page uses it for
                        // page numbers.
                        heading.FreeIcon = m_currentPage;
                        AddNamedDestination(heading.DisableDrive);
                    }

                    EventHandler<PdfFlowContentDrawEventArgs> beforeContentDraw = BeforeContentDraw;
                    if (beforeContentDraw != null)
                    {
                        PdfFlowContentDrawEventArgs args = new PdfFlowContentDrawEventArgs(m_currentPage, flowContent);
                        // Before-draw handlers receive copies of the bounds; after-draw handlers
                        // receive the arrays' own rectangles.
                        args.ContentBounds = new PdfVisualRectangle(bounds[0]);
                        args.ContentInnerBounds = new PdfVisualRectangle(bounds[1]);
                        args.ContentOuterBounds = new PdfVisualRectangle(bounds[2]);
                        beforeContentDraw(this, args);
                    }

                    flowContent.Draw(m_currentPage.Graphics, m_pageDefaults.Margins.Left, m_currentY, AvailableWidth, AvailableHeight, bounds);

                    EventHandler<PdfFlowContentDrawEventArgs> afterContentDraw = AfterContentDraw;
                    if (afterContentDraw != null)
                    {
                        PdfFlowContentDrawEventArgs args = new PdfFlowContentDrawEventArgs(m_currentPage, flowContent);
                        args.ContentBounds = bounds[0];
                        args.ContentInnerBounds = bounds[1];
                        args.ContentOuterBounds = bounds[2];
                        afterContentDraw(this, args);
                    }

                    m_currentY += contentHeight;
                }

                if (layoutResult == -1 || layoutResult == 0)
                {
                    CompletePage();
                    // The new page goes right after the current one, which keeps the order when
                    // the contents pages are inserted in the middle of the document.
                    CreatePage(m_fixedDocument.Pages.IndexOf(m_currentPage) + 1);
                }
            }
            while (layoutResult != 1);
        }

        /// <summary>
        /// Completes the current page, the next content starts on a new page.
        /// </summary>
        public void CloseCurrentPage()
        {
            if (!m_pageCompleted && m_currentPage != null)
            {
                CompletePage();
            }

            // With no current page, the next AddContent creates a new page at the end.
            m_currentPage = null;
        }

        /// <summary>
        /// Completes the current page and starts a new one.
        /// </summary>
        public void StartNewPage()
        {
            if (!m_pageCompleted && m_currentPage != null)
            {
                CompletePage();
            }

            CreatePage(m_fixedDocument.Pages.Count);
        }

        /// <summary>
        /// Gets the fixed document that holds the generated pages.
        /// </summary>
        /// <returns>The underlying fixed document.</returns>
        public PdfFixedDocument GetFixedDocument()
        {
            return m_fixedDocument;
        }

        /// <summary>
        /// Generates the table of contents with the default settings.
        /// </summary>
        public void GenerateTableOfContents()
        {
            GenerateTableOfContents(new PdfFlowDocumentTOCSettings());
        }

        /// <summary>
        /// Generates the table of contents with the given settings.
        /// </summary>
        /// <param name="tocSettings">The table of contents settings.</param>
        public void GenerateTableOfContents(PdfFlowDocumentTOCSettings tocSettings)
        {
            if (tocSettings == null)
            {
                throw new ArgumentNullException("tocSettings");
            }

            if (tocSettings.GenerateDocumentOutline)
            {
                GenerateDocumentOutline(tocSettings);
            }

            if (tocSettings.GenerateContentsPage)
            {
                GenerateContentsPage(tocSettings);
            }
        }

        /// <summary>
        /// Saves the document to the given stream.
        /// </summary>
        /// <param name="stream">The output stream.</param>
        /// <param name="securityHandler">The security handler used to encrypt the document.</param>
        /// <param name="enableObjectCompression">A value indicating whether object compression is used.</param>
        public override void Save(Stream stream, PdfSecurityHandler securityHandler, bool enableObjectCompression)
        {
            if (!m_pageCompleted && m_currentPage != null)
            {
                CompletePage();
            }

            m_fixedDocument.Save(stream, securityHandler, enableObjectCompression);
        }
    }
}
