/*
 * Loads a PDF from a stream, or starts a new one, into an editable document model, and writes that
 * model back as a full rewrite or as an incremental update. InitDocument builds the page
 * collection first, then the outline, form, links, attachments, named destinations, JavaScript,
 * actions, optional content and properties, each bound to the loaded pages. The public properties
 * keep each wrapper object and its entry in TrailerDictionary in step, so a setter changes both.
 * InsertFile copies pages, outline, destinations, scripts, attachments and layer order from
 * another file and rebases every page reference by the insertion index. On save, FreeIcon or
 * UpdateDocumentObjects writes the in-memory collections back into the COS dictionaries, then
 * PdfFile does the writing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Fonts;
using Mivoza.Pdf.Core.Security;
using Mivoza.Pdf.Destinations;
using Mivoza.Pdf.Forms;
using Mivoza.Pdf.Graphics.Fonts;
using Mivoza.Pdf.Graphics.OptionalContent;
using Mivoza.Pdf.Logical;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.DigitalSignatures;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf
{
    /// <summary>
	/// Represents a fixed PDF document.
    /// </summary>
    public class PdfFixedDocument : PdfDocument
    {
        /// <summary>
        /// Holds the writer created by BeginSave and used by EndSave. It stays null until BeginSave
        /// runs, and IncrementalWriter exposes it in between.
        /// </summary>
        private SaveContext pdfIncrementalWriter;
        /// <summary>
        /// Set only when a constructor received a features object. Null here makes Save rewrite the
        /// whole document, and a non-null value makes it append an incremental update. InitDocument
        /// uses its own full-features object when this is null and leaves the field unchanged.
        /// </summary>
        private PdfDocumentFeatures documentFeatures;
        /// <summary>
        /// InitDocument sets this to 1, or to the number of structure objects when features were
        /// given. It is then passed to AppendIncrementalUpdate and CreateWriter.
        /// </summary>
        private long originalDocumentVersion;
        /// <summary>
        /// A table built at the end of InitDocument, indexed by object number with one slot per
        /// structure object. GetCosObjectByNumber and GetCosObjectCount read it, and it is not
        /// rebuilt afterwards.
        /// </summary>
        private PdfCosObject[] cosObjects;
        private PdfVersionExtension versionExtension;
        /// <summary>
        /// Null when pages were not enabled at load. InitDocument builds it before the outline,
        /// form, links, named destinations, actions and optional content, because each of those
        /// looks pages up in it.
        /// </summary>
        private PdfPageCollection pages;
        /// <summary>
        /// Null when EnableDocumentOutline was off at load; otherwise LoadOutline creates it, even
        /// for a document without an Outlines dictionary.
        /// </summary>
        private PdfOutlineItemCollection outline;
        private PdfForm form;
        private PdfNamedDestinationCollection namedDestinations;
        private PdfJavaScriptBlockCollection javaScriptBlocks;
        private PdfDocumentFileAttachmentCollection fileAttachments;
        private PdfOutputIntentCollection outputIntentCollection;
        private PdfPageLabelingRangeCollection pageLabelingCollection;
        private PdfOptionalContentProperties optionalContentProperties;
        private PdfXmpMetadata xmpMetadata;
        private PdfAction openAction;
        /// <summary>
        /// WC, WS, DS, WP and DP back the five JavaScript action properties below. LoadActions
        /// fills each from the AA entry of the same name, and each setter writes it back through
        /// AttachAction.
        /// </summary>
        private PdfJavaScriptAction WC;
        private PdfJavaScriptAction WS;
        private PdfJavaScriptAction DS;
        private PdfJavaScriptAction WP;
        private PdfJavaScriptAction DP;
        private PdfDocumentInformation documentInformation;
        private PdfViewerPreferences viewerPreferences;

        /// <summary>
		/// Initializes a new instance.
        /// </summary>
        public PdfFixedDocument()
        {
            // A new empty PdfFile is used and documentFeatures stays null, so Save later writes
            // the whole document rather than an incremental update.
            this.pdfFile = new PdfFile();
            this.InitDocument(this.pdfFile);
        }

        /// <summary>
		/// Initializes a new instance.
        /// </summary>
		/// <param name="stream">A stream that represents PDF document. Null reference indicates new PDF document.</param>
        public PdfFixedDocument(Stream stream)
            : this(stream, null, null)
        {
        }

        /// <summary>
		/// Initializes a new instance.
        /// </summary>
		/// <param name="stream">A stream that represents PDF document. Null reference indicates new PDF document.</param>
		/// <param name="documentFeatures">Features that should be disabled during document processing and should not be loaded.</param>
		public PdfFixedDocument(Stream stream, PdfDocumentFeatures documentFeatures)
            : this(stream, null, documentFeatures)
        {
        }

        /// <summary>
		/// Initializes a new instance.
        /// </summary>
		/// <param name="stream">A stream that represents PDF document. Null reference indicates new PDF document.</param>
		/// <param name="password">A string that represents a password for an encrypted PDF document.</param>
		public PdfFixedDocument(Stream stream, string password)
            : this(stream, password, null)
        {
        }

        /// <summary>
		/// Initializes a new instance.
        /// </summary>
		/// <param name="stream">A stream that represents PDF document. Null reference indicates new PDF document.</param>
		/// <param name="password">A string that represents a password for an encrypted PDF document.</param>
		/// <param name="documentFeatures">Features that should be disabled during document processing and should not be loaded.</param>
		public PdfFixedDocument(Stream stream, string password, PdfDocumentFeatures documentFeatures)
        {
            this.pdfFile = new PdfFile(stream, password, documentFeatures);
            // Assigned before InitDocument, which reads this field to pick what to load and to set
            // originalDocumentVersion. Without this order every stream would be loaded with all
            // features and saved as a full rewrite.
            this.documentFeatures = documentFeatures;
            this.InitDocument(this.pdfFile);
        }

        /// <summary>
		/// Appends file to this instance.
        /// </summary>
		/// <param name="stream">A stream that represents PDF document.</param>
        public void AppendFile(Stream stream)
        {
            // Appending is insertion after the last page and the last top-level outline item. With
            // 5 pages and 2 outline items, the new pages start at index 5 and the new outline
            // items at index 2.
            this.InsertFile(this.Pages.Count, this.Outline.Count, stream);
        }

        /// <summary>
		/// Inserts file to this instance at specified indices.
        /// </summary>
		/// <param name="pageIndex">A 32-bit signed integer that represents zero-based pages index where inserted file's pages start.</param>
		/// <param name="outlineIndex">A 32-bit signed integer that represents zero-based outline index where inserted file's outline items start.</param>
		/// <param name="stream">A stream that represents PDF document.</param>
        public void InsertFile(int pageIndex, int outlineIndex, Stream stream)
        {
            // The source is opened without a password or feature options, so all of its parts are
            // available to extract.
            PdfFile file = new PdfFile(stream);
            PdfPage page = null;

            // Pages are inserted in order, so source page i lands at pageIndex + i. With pageIndex
            // 2 and three source pages, they take indices 2, 3 and 4, and the former page 2 moves
            // to 5.
            for (int i = 0; i < file.PageCount; i++)
            {
                page = file.ExtractPage(i, true);
                this.Pages.Insert(pageIndex + i, page);
            }

            PdfOutlineItemCollection outline = file.ExtractOutlines();
			// These destinations come from the source file. They are used below to resolve its
			// links and outline items and are not added to NamedDestinations.
			PdfNamedDestinationCollection namedDestinations = file.ExtractNamedDestinations(true);

            {
                PdfPageNumberDestination destination;

				// Page-number destinations are rebased onto this document: a destination to source
				// page 0 inserted at pageIndex 4 now points at page 4. Other destination kinds
				// keep their values.
				for (int i = 0; i < namedDestinations.Count; i++)
                {
					destination = namedDestinations[i].Destination as PdfPageNumberDestination;
                    if (destination != null)
                    {
                        destination.PageNumber = destination.PageNumber + pageIndex;
                    }
                }
            }

            // Both resolution steps run after every source page is in Pages, because they index
            // Pages at pageIndex plus the source page number. Links are resolved only on the
            // inserted pages.
            this.ResolveLinks(this, pageIndex, file.PageCount, namedDestinations);
            this.ResolveOutlineItems(this, pageIndex, outline, namedDestinations);

            // Top-level items keep their source order starting at outlineIndex. Their children
            // come along inside each item and were already resolved by the recursive call above.
            for (int i = 0; i < outline.Count; i++)
            {
                this.Outline.Insert(i + outlineIndex, outline[i]);
            }

            {
                // A clashing name gets "_0" appended. While the result still clashes, "_" and the
                // next counter value are appended to the current name, so "init" becomes "init_0",
                // then "init_0_1", then "init_0_1_2". The counter restarts at 0 for each block.
                PdfJavaScriptBlockCollection blocks = file.ExtractJavaScriptFragments();
                int count = 0;

                for (int i = 0; i < blocks.Count; i++)
                {
                    count = 0;

                    if (this.JavaScriptBlocks[blocks[i].Name] != null)
                    {
                        blocks[i].Name = blocks[i].Name + "_" + count.ToString();
                        while (this.JavaScriptBlocks[blocks[i].Name] != null)
                        {
                            count++;
                            blocks[i].Name = blocks[i].Name + "_" + count.ToString();
                        }
                    }

                    this.JavaScriptBlocks.Add(blocks[i]);
                }
            }

            {
                // Attachments follow the same renaming as the JavaScript blocks, keyed by
                // NameKey.Value: a clash on "a.txt" gives "a.txt_0", then "a.txt_0_1", and so on.
                PdfDocumentFileAttachmentCollection attachments = file.ExtractFileAttachments();
                int count = 0;

                for (int i = 0; i < attachments.Count; i++)
                {
                    count = 0;

                    if (this.FileAttachments[attachments[i].NameKey.Value] != null)
                    {
                        attachments[i].NameKey.Value = attachments[i].NameKey.Value + "_" + count.ToString();
                        while (this.FileAttachments[attachments[i].NameKey.Value] != null)
                        {
                            count++;
                            attachments[i].NameKey.Value = attachments[i].NameKey.Value + "_" + count.ToString();
                        }
                    }

                    this.FileAttachments.Add(attachments[i]);
                }
            }

            // Layer order is merged only when this document already has optional content
            // properties and the source's default configuration D has an Order array. In every
            // other case the source's Order is not imported.
            if (this.optionalContentProperties != null)
            {
                if (file.PdfStructure.OptionalContentProperties != null)
                {
                    PdfCosDictionary config = file.PdfStructure.OptionalContentProperties[PdfNames.D] as PdfCosDictionary;
                    if (config != null)
                    {
                        PdfCosArray orderArray = config[PdfNames.Order] as PdfCosArray;
                        if (orderArray != null)
                        {
                            // A temporary root gathers the imported tree, so that only its
                            // top-level nodes are appended to this document's display tree and the
                            // root itself is not.
                            PdfOptionalContentDisplayTreeNode tree = new PdfOptionalContentDisplayTreeNode("dummy");

                            this.ImportDisplayTreeNodes(tree, orderArray);

                            for (int i = 0; i < tree.Nodes.Count; i++)
                            {
                                this.optionalContentProperties.DisplayTree.Nodes.Add(tree.Nodes[i]);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Walks an Order array. Each indirect reference becomes a node for every group in this
        /// document's OcgList whose OriginalObjectNumber equals the reference number, and each
        /// string becomes a label node. A nested array is imported as children of the most recently
        /// added node, or of list_item when none has been added yet. A reference with no matching
        /// group adds nothing. For [ref 5, [ref 6, ref 7]], group 5 gets groups 6 and 7 as its
        /// children.
        /// </summary>
        private void ImportDisplayTreeNodes(PdfOptionalContentDisplayTreeNode list_item, PdfCosArray array)
        {
            // Tracks the node last added at this level; the next nested array is attached under
            // it.
            PdfOptionalContentDisplayTreeNode parent = list_item;

            for (int i = 0; i < array.Length; i++)
            {
                PdfCosIndirectReference indirect = array[i] as PdfCosIndirectReference;

                if (indirect != null)
                {
                    for (int j = 0; j < this.optionalContentProperties.OcgList.Count; j++)
                    {
                        if ((this.optionalContentProperties.OcgList[j].CosDictionary as PdfCosDictionaryContainer).OriginalObjectNumber == indirect.RefValue)
                        {
                            parent = new PdfOptionalContentDisplayTreeNode(this.optionalContentProperties.OcgList[j]);
                            list_item.Nodes.Add(parent);
                        }
                    }
                }
                else
                {
                    PdfCosString cosString = array[i] as PdfCosString;

                    if (cosString != null)
                    {
                        parent = new PdfOptionalContentDisplayTreeNode(cosString.Value);
                        list_item.Nodes.Add(parent);
                    }
                    else
                    {
                        PdfCosArray cosArray = array[i] as PdfCosArray;
                        if (cosArray != null)
                        {
                            this.ImportDisplayTreeNodes(parent, cosArray);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Rewrites link targets on the inserted pages, page_index through page_index + page_count
        /// - 1, so they point into this document. A named destination is replaced by the source's
        /// entry of that name. A page-number destination becomes a direct destination bound to a
        /// page object. A link's own Destination is handled first, and a GoTo action's destination
        /// only when the link has none.
        /// </summary>
        private void ResolveLinks(PdfFixedDocument new_document, int page_index, int page_count, PdfNamedDestinationCollection foreign_named_destination_collection)
        {
            for (int i = 0; i < page_count; i++)
            {
                PdfAnnotationCollection annotations = this.Pages[i + page_index].Annotations;

                for (int j = 0; j < annotations.Count; j++)
                {
                    PdfLinkAnnotation linkAnnotation = annotations[j] as PdfLinkAnnotation;

                    if (linkAnnotation != null)
                    {
                        if (linkAnnotation.Destination != null)
                        {
                            if (linkAnnotation.Destination.Type == PdfDestinationType.NamedDestination)
                            {
                                // An unknown name leaves the named destination as it was. A found
                                // entry was already rebased in InsertFile, and its destination
                                // object is assigned unchanged.
                                PdfNamedDestination destination = foreign_named_destination_collection[(linkAnnotation.Destination as PdfNamedDestination).Name];

                                if (destination != null)
                                {
                                    linkAnnotation.Destination = destination.Destination;
                                }
                            }
                            else if (linkAnnotation.Destination.Type == PdfDestinationType.PageNumberDestination)
                            {
                                PdfPageNumberDestination pageNumberDestination = linkAnnotation.Destination as PdfPageNumberDestination;
                                // The destination array is copied element by element into a new
                                // array that backs the direct destination. The page itself is set
                                // separately below.
                                PdfCosArray arr = new PdfCosArray();

                                for (int k = 0; k < pageNumberDestination.DestinationArray.Length; k++)
                                {
                                    arr.Add(pageNumberDestination.DestinationArray[k]);
                                }

                                PdfPageDirectDestination pageDirectDestination = null;

                                // With page_index 3 and PageNumber 1, the link is bound to page 4.
                                // When the sum reaches Pages.Count, as with 3 + 8 in a 10-page
                                // document, no destination is built and the link's Destination
                                // becomes null.
                                if (page_index + pageNumberDestination.PageNumber < new_document.Pages.Count)
                                {
                                    pageDirectDestination = new PdfPageDirectDestination(arr);
                                    pageDirectDestination.Page = new_document.Pages[page_index + pageNumberDestination.PageNumber];
                                }

                                linkAnnotation.Destination = pageDirectDestination;
                            }
                        }
                        else
                        {
                            // With no Destination on the link, a GoTo action carries the target
                            // and gets the same rewrite. Links with other action types are left as
                            // they are.
                            PdfGoToAction gotoAction = linkAnnotation.Action as PdfGoToAction;
                            if (gotoAction != null)
                            {
                                if (gotoAction.Destination != null)
                                {
                                    if (gotoAction.Destination.Type == PdfDestinationType.NamedDestination)
                                    {
                                        PdfNamedDestination destination = foreign_named_destination_collection[(gotoAction.Destination as PdfNamedDestination).Name];

                                        if (destination != null)
                                        {
                                            gotoAction.Destination = destination.Destination;
                                        }
                                    }
                                    else if (gotoAction.Destination.Type == PdfDestinationType.PageNumberDestination)
                                    {
                                        PdfPageNumberDestination pageNumberDestination = gotoAction.Destination as PdfPageNumberDestination;
                                        PdfCosArray arr = new PdfCosArray();

                                        for (int k = 0; k < pageNumberDestination.DestinationArray.Length; k++)
                                        {
                                            arr.Add(pageNumberDestination.DestinationArray[k]);
                                        }

                                        PdfPageDirectDestination pageDirectDestination = null;

                                        // The same range rule applies here: an out-of-range page
                                        // sets the action's destination to null.
                                        if (page_index + pageNumberDestination.PageNumber < new_document.Pages.Count)
                                        {
                                            pageDirectDestination = new PdfPageDirectDestination(arr);
                                            pageDirectDestination.Page = new_document.Pages[page_index + pageNumberDestination.PageNumber];
                                        }

                                        gotoAction.Destination = pageDirectDestination;
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

		/// <summary>
		/// Applies the rewrite of ResolveLinks to outline items from the source, and recursively to
		/// their children. Unlike ResolveLinks, a page-number target is bound without comparing
		/// against Pages.Count, so page_index + PageNumber has to be a valid page index for every
		/// such item.
		/// </summary>
		private void ResolveOutlineItems(PdfFixedDocument new_document, int page_index, PdfOutlineItemCollection items, PdfNamedDestinationCollection foreign_named_destination_collection)
        {
            for (int i = 0; i < items.Count; i++)
            {
                if (items[i].Destination != null)
                {
                    if (items[i].Destination.Type == PdfDestinationType.NamedDestination)
                    {
						PdfNamedDestination destination = foreign_named_destination_collection[(items[i].Destination as PdfNamedDestination).Name];

                        if (destination != null)
                        {
                            items[i].Destination = destination.Destination;
                        }
                    }
                    else if (items[i].Destination.Type == PdfDestinationType.PageNumberDestination)
                    {
                        PdfPageNumberDestination pageNumberDestination = items[i].Destination as PdfPageNumberDestination;
                        PdfCosArray arr = new PdfCosArray();

                        for (int j = 0; j < pageNumberDestination.DestinationArray.Length; j++)
                        {
                            arr.Add(pageNumberDestination.DestinationArray[j]);
                        }

                        // Example: an item pointing at source page 2, inserted at page_index 5,
                        // becomes a direct destination bound to page 7 of this document.
                        PdfPageDirectDestination pageDirectDestination = new PdfPageDirectDestination(arr);
                        pageDirectDestination.Page = new_document.Pages[page_index + pageNumberDestination.PageNumber];

                        items[i].Destination = pageDirectDestination;
                    }
                }
                else
                {
                    PdfGoToAction goToAction = items[i].Action as PdfGoToAction;
                    if (goToAction != null)
                    {
                        if (goToAction.Destination != null)
                        {
                            if (goToAction.Destination.Type == PdfDestinationType.NamedDestination)
                            {
								PdfNamedDestination destination = foreign_named_destination_collection[(goToAction.Destination as PdfNamedDestination).Name];

                                if (destination != null)
                                {
                                    goToAction.Destination = destination.Destination;
                                }
                            }
                            else if (goToAction.Destination.Type == PdfDestinationType.PageNumberDestination)
                            {
                                PdfPageNumberDestination pageNumberDestination = goToAction.Destination as PdfPageNumberDestination;
                                PdfCosArray arr = new PdfCosArray();

                                for (int j = 0; j < pageNumberDestination.DestinationArray.Length; j++)
                                {
                                    arr.Add(pageNumberDestination.DestinationArray[j]);
                                }

                                PdfPageDirectDestination pageDirectDestination = new PdfPageDirectDestination(arr);
                                pageDirectDestination.Page = new_document.Pages[page_index + pageNumberDestination.PageNumber];

                                goToAction.Destination = pageDirectDestination;
                            }
                        }
                    }
                }

                // Children are resolved after their parent, depth first, with the same page offset
                // and the same source destinations.
                if (items[i].Items.Count > 0)
                {
                    this.ResolveOutlineItems(new_document, page_index, items[i].Items, foreign_named_destination_collection);
                }
            }
        }

        /// <summary>
        /// Null until BeginSave has created a writer.
        /// </summary>
        internal SaveContext IncrementalWriter
        {
            get
            {
                return this.pdfIncrementalWriter;
            }
        }

        /// <summary>
		/// Gets or sets the version of the PDF of this document.
        /// </summary>
        public PdfVersion PdfVersion
        {
            // A Version name in TrailerDictionary takes precedence. When none is read, the
            // structure's version is used with a slash in front, so a structure version of 1.7
            // gives "/1.7" and Version17. Any other string returns Unknown.
            get
            {
                PdfVersion version = PdfVersion.Unknown;

                string versionName = this.pdfFile.TrailerDictionary.GetKeyValueAsString(PdfNames.Version, "");
                if (versionName == "")
                {
                    versionName = "/" + this.pdfFile.PdfStructure.Version;
                }

                switch (versionName)
                {
                    case "/1.0":
                        version = PdfVersion.Version10;
                        break;
                    case "/1.1":
                        version = PdfVersion.Version11;
                        break;
                    case "/1.2":
                        version = PdfVersion.Version12;
                        break;
                    case "/1.3":
                        version = PdfVersion.Version13;
                        break;
                    case "/1.4":
                        version = PdfVersion.Version14;
                        break;
                    case "/1.5":
                        version = PdfVersion.Version15;
                        break;
                    case "/1.6":
                        version = PdfVersion.Version16;
                        break;
                    case "/1.7":
                        version = PdfVersion.Version17;
                        break;
                    case "/2.0":
                        version = PdfVersion.Version20;
                        break;
                }

                return version;
            }
            set
            {
                // Only Unknown is rejected. An enum value not listed below is written as "/1.4",
                // the starting value of versionName.
                if (value == PdfVersion.Unknown)
                {
                    throw new ArgumentOutOfRangeException("PdfVersion", "PdfVersion cannot be set to unknown.");
                }

                string versionName = "/1.4";

                switch (value)
                {
                    case (PdfVersion.Version10):
                        versionName = "/1.0";
                        break;
                    case (PdfVersion.Version11):
                        versionName = "/1.1";
                        break;
                    case (PdfVersion.Version12):
                        versionName = "/1.2";
                        break;
                    case (PdfVersion.Version13):
                        versionName = "/1.3";
                        break;
                    case (PdfVersion.Version14):
                        versionName = "/1.4";
                        break;
                    case (PdfVersion.Version15):
                        versionName = "/1.5";
                        break;
                    case (PdfVersion.Version16):
                        versionName = "/1.6";
                        break;
                    case (PdfVersion.Version17):
                        versionName = "/1.7";
                        break;
                    case (PdfVersion.Version20):
                        versionName = "/2.0";
                        break;
                }

                // The version is stored as a name in TrailerDictionary, which the getter checks
                // first, so reading the property back returns the value just set.
                this.pdfFile.TrailerDictionary[PdfNames.Version] = new PdfCosName(versionName);
            }
        }

        /// <summary>
		/// Gets or sets vendor extension.
        /// </summary>
        public PdfVersionExtension VersionExtension
        {
            get
            {
                return this.versionExtension;
            }
            set
            {
                // Assigning the same reference again does nothing, so the Extensions dictionary is
                // not touched.
                if (this.versionExtension != value)
                {
                    this.versionExtension = value;

                    if (this.versionExtension != null)
                    {
                        PdfCosDictionary extensions = this.pdfFile.TrailerDictionary[PdfNames.Extensions] as PdfCosDictionary;

                        if (extensions == null)
                        {
                            extensions = new PdfCosDictionary();
                            this.pdfFile.TrailerDictionary[PdfNames.Extensions] = extensions;
                        }

                        // An entry already stored under the developer ID keeps its own dictionary
                        // and only receives ExtensionLevel and BaseVersion. A missing entry is
                        // filled with the extension's DisconnectDockingPane dictionary.
                        PdfCosDictionary extension = extensions[this.versionExtension.ExtensionDeveloperID] as PdfCosDictionary;

                        if (extension == null)
                        {
                            extensions[this.versionExtension.ExtensionDeveloperID] = this.versionExtension.DisconnectDockingPane;
                        }
                        else
                        {
                            extension[PdfNames.ExtensionLevel] = this.versionExtension.DisconnectDockingPane[PdfNames.ExtensionLevel];
                            extension[PdfNames.BaseVersion] = this.versionExtension.DisconnectDockingPane[PdfNames.BaseVersion];
                        }
                    }
                    else
                    {
                        // Clearing affects only the ADBE entry: its ExtensionLevel and BaseVersion
                        // become null, while the entry and the Extensions dictionary remain.
                        // Extensions under other IDs are left as they are.
                        PdfCosDictionary extensions = this.pdfFile.TrailerDictionary[PdfNames.Extensions] as PdfCosDictionary;

                        if (extensions != null)
                        {
							PdfCosDictionary ADBE_extension = extensions[PdfNames.ADBE] as PdfCosDictionary;

							if (ADBE_extension != null)
							{
								ADBE_extension[PdfNames.ExtensionLevel] = null;
								ADBE_extension[PdfNames.BaseVersion] = null;
							}
                        }
                    }
                }
            }
        }

        /// <summary>
		/// Gets the pages of this document.
        /// </summary>
        public PdfPageCollection Pages
        {
            // Null when the document was loaded with pages disabled.
            get
            {
                return this.pages;
            }
        }

        /// <summary>
		/// Gets the outline of this document.
        /// </summary>
        public PdfOutlineItemCollection Outline
        {
            get
            {
                return this.outline;
            }
        }

        /// <summary>
		/// Gets the interactive form of this document.
        /// </summary>
        public PdfForm Form
        {
            // Null unless both pages and form fields were enabled at load.
            get
            {
                return this.form;
            }
        }

        /// <summary>
		/// Gets the named destinations of this document.
        /// </summary>
        public PdfNamedDestinationCollection NamedDestinations
        {
            // Null when EnableDocumentNamedDestinations was off at load.
            get
            {
                return this.namedDestinations;
            }
        }

        /// <summary>
		/// Gets the JavaScript fragments of this document.
        /// </summary>
        public PdfJavaScriptBlockCollection JavaScriptBlocks
        {
            // Null when EnableDocumentJavaScriptFragments was off at load.
            get
            {
                return this.javaScriptBlocks;
            }
        }

        /// <summary>
		/// Gets the file attachments of this document.
        /// </summary>
        public PdfDocumentFileAttachmentCollection FileAttachments
        {
            // Null when EnableDocumentFileAttachments was off at load.
            get
            {
                return this.fileAttachments;
            }
        }

        /// <summary>
		/// Gets or sets the output intents of this document.
        /// </summary>
        public PdfOutputIntentCollection OutputIntents
        {
            get
            {
                return this.outputIntentCollection;
            }
            set
            {
                // The field and the OutputIntents entry are kept in step: a value writes its
                // CosArray, and null clears the entry.
                this.outputIntentCollection = value;
                if (this.outputIntentCollection != null)
                {
                    this.pdfFile.TrailerDictionary[PdfNames.OutputIntents] = this.outputIntentCollection.CosArray;
                }
                else
                {
                    this.pdfFile.TrailerDictionary[PdfNames.OutputIntents] = null;
                }
            }
        }

        /// <summary>
		/// Gets the page labeling ranges.
        /// </summary>
        public PdfPageLabelingRangeCollection PageLabelingRanges
        {
            get
            {
                // InitDocument always creates this collection, so it is not null after
                // construction. When it is empty at save time, UpdatePageLabels removes the
                // PageLabels entry.
                return this.pageLabelingCollection;
            }
        }

        /// <summary>
		/// Gets or sets the optional content properties of this document.
        /// </summary>
        public PdfOptionalContentProperties OptionalContentProperties
        {
            get
            {
                return this.optionalContentProperties;
            }
            set
            {
                // The field and the OCProperties entry are kept in step.
                // UpdateOptionalContentProperties still removes the entry at save time when the
                // value holds no groups.
                this.optionalContentProperties = value;
                if (this.optionalContentProperties != null)
                {
                    this.pdfFile.TrailerDictionary[PdfNames.OCProperties] = this.optionalContentProperties.CosDictionary;
                }
                else
                {
                    this.pdfFile.TrailerDictionary[PdfNames.OCProperties] = null;
                }
            }
        }

        /// <summary>
		/// Gets or sets the XMP metadata of this document.
        /// </summary>
        public PdfXmpMetadata XmpMetadata
        {
            get
            {
                return this.xmpMetadata;
            }
            set
            {
                // Assigning null clears the Metadata entry. Setting DocumentInformation to null
                // clears the same entry but leaves this field holding its object.
                this.xmpMetadata = value;
                if (this.xmpMetadata != null)
                {
                    this.pdfFile.TrailerDictionary[PdfNames.Metadata] = this.xmpMetadata.Stream;
                }
                else
                {
                    this.pdfFile.TrailerDictionary[PdfNames.Metadata] = null;
                }
            }
        }

        /// <summary>
		/// Gets or sets the open PDF action of this document.
        /// </summary>
        public PdfAction OpenAction
        {
            get
            {
                return this.openAction;
            }
            set
            {
                // A value writes its CosAction under OpenAction, and null clears that entry.
                this.openAction = value;

                if (this.openAction != null)
                {
                    this.pdfFile.TrailerDictionary[PdfNames.OpenAction] = this.openAction.CosAction;
                }
                else
                {
                    this.pdfFile.TrailerDictionary[PdfNames.OpenAction] = null;
                }
            }
        }

        /// <summary>
		/// Gets or sets the JavaScript action that is executed before the document is closed.
        /// </summary>
        public PdfJavaScriptAction BeforeCloseAction
        {
            get
            {
                return this.WC;
            }
            set
            {
                // Each of these setters stores the action and mirrors it into the AA dictionary
                // through AttachAction. A null value removes the key there, and the AA dictionary
                // too once it is empty.
                this.WC = value;

                this.AttachAction(PdfNames.WC, this.WC);
            }
        }

        /// <summary>
		/// Gets or sets the JavaScript action that is executed before the document is saved.
        /// </summary>
        public PdfJavaScriptAction BeforeSaveAction
        {
            get
            {
                return this.WS;
            }
            set
            {
                this.WS = value;

                this.AttachAction(PdfNames.WS, this.WS);
            }
        }

        /// <summary>
		/// Gets or sets the JavaScript action that is executed after the document is saved.
        /// </summary>
        public PdfJavaScriptAction AfterSaveAction
        {
            get
            {
                return this.DS;
            }
            set
            {
                this.DS = value;

                this.AttachAction(PdfNames.DS, this.DS);
            }
        }

        /// <summary>
		/// Gets or sets the JavaScript action that is executed before the document is printed.
        /// </summary>
        public PdfJavaScriptAction BeforePrintAction
        {
            get
            {
                return this.WP;
            }
            set
            {
                this.WP = value;

                this.AttachAction(PdfNames.WP, this.WP);
            }
        }

        /// <summary>
		/// Gets or sets the JavaScript action that is executed after the document is printed.
        /// </summary>
        public PdfJavaScriptAction AfterPrintAction
        {
            get
            {
                return this.DP;
            }
            set
            {
                this.DP = value;

                this.AttachAction(PdfNames.DP, this.DP);
            }
        }

        /// <summary>
		/// Gets or sets the document information of this document.
        /// </summary>
        public PdfDocumentInformation DocumentInformation
        {
            get
            {
                return this.documentInformation;
            }
            set
            {
                // Assigning the same reference does nothing. A new value supplies its
                // DisableActivator dictionary as the file's document information. Null removes
                // both that dictionary and the Metadata entry, while the xmpMetadata field keeps
                // its object.
                if (this.documentInformation != value)
                {
                    this.documentInformation = value;

                    if (this.documentInformation != null)
                    {
                        this.pdfFile.DocumentInformationDictionary = this.documentInformation.DisableActivator;
                    }
                    else
                    {
                        this.pdfFile.DocumentInformationDictionary = null;
                        this.pdfFile.TrailerDictionary[PdfNames.Metadata] = null;
                    }
                }
            }
        }

        /// <summary>
		/// Gets or sets the viewer preferences of this document.
        /// </summary>
        public PdfViewerPreferences ViewerPreferences
        {
            get
            {
                return this.viewerPreferences;
            }
            set
            {
                // Assigning the same reference does nothing; otherwise the ViewerPreferences entry
                // follows the value, and null clears it.
                if (this.viewerPreferences != value)
                {
                    this.viewerPreferences = value;

                    if (this.viewerPreferences != null)
                    {
                        this.pdfFile.TrailerDictionary[PdfNames.ViewerPreferences] = this.viewerPreferences.CosDictionary;
                    }
                    else
                    {
                        this.pdfFile.TrailerDictionary[PdfNames.ViewerPreferences] = null;
                    }
                }
            }
        }

		/// <summary>
		/// Gets or sets a PdfDisplayMode enumeration value that specifies how document should be displayed when opened.
		/// </summary>
		public PdfDisplayMode DisplayMode
		{
			get
			{
				PdfDisplayMode displayMode = PdfDisplayMode.UseNone;

				// A missing PageMode reads as "/UseNone", and any name not in this chain also
				// yields UseNone.
				string pageMode = this.pdfFile.TrailerDictionary.GetKeyValueAsString(PdfNames.PageMode, "/UseNone");

				if (pageMode == "/UseNone")
				{
					displayMode = PdfDisplayMode.UseNone;
				}
				else if (pageMode == "/UseOutlines")
				{
					displayMode = PdfDisplayMode.UseOutlines;
				}
				else if (pageMode == "/UseThumbs")
				{
					displayMode = PdfDisplayMode.UseThumbs;
				}
				else if (pageMode == "/FullScreen")
				{
					displayMode = PdfDisplayMode.FullScreen;
				}
				else if (pageMode == "/UseOC")
				{
					displayMode = PdfDisplayMode.UseOC;
				}
				else if (pageMode == "/UseAttachments")
				{
					displayMode = PdfDisplayMode.UseAttachments;
				}

				return displayMode;
			}
			set
			{
				// The write is skipped when the current mode already equals the value, so
				// assigning UseNone leaves an absent PageMode absent. Otherwise the enum name is
				// written with a slash in front, so UseOutlines becomes "/UseOutlines", which the
				// getter maps back.
				if (this.DisplayMode != value)
				{
					pdfFile.TrailerDictionary[PdfNames.PageMode] = new PdfCosName("/" + value.ToString());
				}
			}
		}

		/// <summary>
		/// Gets or sets a PdfPageLayout enumeration value that specifies layout that should be used when document is displayed.
		/// </summary>
		public PdfPageLayout PageLayout
		{
			get
			{
				PdfPageLayout pageMode = PdfPageLayout.SinglePage;

				// A missing or unrecognized layout reads as SinglePage.
				string pageMode_string = this.pdfFile.TrailerDictionary.GetKeyValueAsString("/PageLayout", "/SinglePage");

				if (pageMode_string == "/SinglePage")
				{
					pageMode = PdfPageLayout.SinglePage;
				}
				else if (pageMode_string == "/OneColumn")
				{
					pageMode = PdfPageLayout.OneColumn;
				}
				else if (pageMode_string == "/TwoColumnLeft")
				{
					pageMode = PdfPageLayout.TwoColumnLeft;
				}
				else if (pageMode_string == "/TwoColumnRight")
				{
					pageMode = PdfPageLayout.TwoColumnRight;
				}
				else if (pageMode_string == "/TwoPageLeft")
				{
					pageMode = PdfPageLayout.TwoPageLeft;
				}
				else if (pageMode_string == "/TwoPageRight")
				{
					pageMode = PdfPageLayout.TwoPageRight;
				}

				return pageMode;
			}
			set
			{
				// As with DisplayMode, an equal value writes nothing. Otherwise the enum name is
				// written with a slash, so TwoPageLeft becomes "/TwoPageLeft".
				if (this.PageLayout != value)
				{
					pdfFile.TrailerDictionary[PdfNames.PageLayout] = new PdfCosName("/" + value.ToString());
				}
			}
		}

        /// <summary>
        /// Keeps one key of the AA dictionary in line with an action. A value creates the AA
        /// dictionary when needed and stores the action's CosAction under the key. Null clears the
        /// key, and the AA entry itself once no keys remain.
        /// </summary>
        private void AttachAction(PdfCosName key, PdfAction action)
        {
            if (action != null)
            {
                PdfCosDictionary AA_dictionary = this.pdfFile.TrailerDictionary[PdfNames.AA] as PdfCosDictionary;

                if (AA_dictionary == null)
                {
                    AA_dictionary = new PdfCosDictionary();
                    this.pdfFile.TrailerDictionary[PdfNames.AA] = AA_dictionary;
                }

                AA_dictionary[key] = action.CosAction;
            }
            else
            {
                PdfCosDictionary AA_dictionary = this.pdfFile.TrailerDictionary[PdfNames.AA] as PdfCosDictionary;

                if (AA_dictionary != null)
                {
                    AA_dictionary[key] = null;

                    // When the last action is removed, the empty AA dictionary is dropped from
                    // TrailerDictionary so that it is not written out empty.
                    if (AA_dictionary.Count == 0)
                    {
                        this.pdfFile.TrailerDictionary[PdfNames.AA] = null;
                    }
                }
            }
        }

        /// <summary>
        /// Calls CopyPackage on every loaded page and does nothing when pages were not loaded.
        /// UpdateDocumentObjects runs it after the other document-level updates.
        /// </summary>
        internal void FlushPages()
        {
            if (this.pages != null)
            {
                for (int i = 0; i < this.Pages.Count; i++)
                {
                    this.Pages[i].CopyPackage();
                }
            }
        }

        /// <summary>
        /// Brings the catalog and the page objects up to date with the document, as Save does
        /// before writing, so they can be checked before the document is saved.
        /// </summary>
        internal void FreeIcon()
        {
            // Pages must be prepared before the document-level updates, and flushed after them, so
            // their changes land in the objects being written; pages not loaded are skipped.
            for (int i = 0; this.pages != null && i < this.pages.Count; i++)
            {
                this.pages[i].ReplaceQueue();
            }

            // Save reaches the document updates through this method. EndSave calls
            // UpdateDocumentObjects directly, so ReplaceQueue is not run on the pages on that
            // path.
            this.UpdateDocumentObjects();
        }

        /// <summary>
        /// The document-level updates that every save runs before writing, the pages flushed last.
        /// </summary>
        private void UpdateDocumentObjects()
        {
            // UpdateJavaScriptBlocks, UpdateNamedDestinations and UpdateFileAttachments each look
            // up or create the same Names dictionary. Whichever runs first creates it, and the
            // others reuse it.
            this.UpdateFormFields();
            this.UpdateOutline();
            this.UpdatePageLabels();
            this.UpdateJavaScriptBlocks();
            this.UpdateNamedDestinations();
            this.UpdateFileAttachments();
            this.UpdateOptionalContentProperties();
            this.UpdateXmpMetadata();
            this.FlushPages();
        }

        /// <summary>
        /// Prepares the form root for writing. Each entry of Fields that is a dictionary loses its
        /// Parent entry, and its DR resources are merged into the form's DR, which is then stored
        /// back. Other entries are skipped, and when Fields is missing, DR is written back as read.
        /// </summary>
        private void UpdateFormFields()
        {
            if (this.Form != null)
            {
                PdfCosDictionary acroFormResources = this.Form.Root[PdfNames.DR] as PdfCosDictionary;

                if (this.form != null)
                {
                    PdfCosArray fields = this.Form.Root[PdfNames.Fields] as PdfCosArray;

                    if (fields != null)
                    {
                        for (int i = 0; i < fields.Length; i++)
                        {
                            PdfCosDictionary dict = fields[i] as PdfCosDictionary;
                            if (dict != null)
                            {
                                // IsDirty is saved before clearing Parent and restored after, so
                                // removing Parent leaves the field's dirty state as it was before
                                // this step.
                                bool change_depth = dict.IsDirty;
                                dict[PdfNames.Parent] = null;
                                dict.IsDirty = change_depth;

                                PdfCosDictionary fieldResources = dict[PdfNames.DR] as PdfCosDictionary;
                                if (fieldResources != null)
                                {
                                    // Resources build up: each field's DR is merged into the
                                    // running result, which starts from the form's own DR as read
                                    // above.
                                    acroFormResources = PageHelper.MergeResources(acroFormResources, fieldResources);
                                }
                            }
                        }
                    }

                    this.Form.Root[PdfNames.DR] = acroFormResources;
                }
            }
        }

        /// <summary>
        /// Runs only when blocks exist, so an empty collection leaves any loaded JavaScript entry
        /// of the Names dictionary as it was. Otherwise the Names and JavaScript dictionaries are
        /// created on demand, UpdateCosDictionary is called on the collection, and its
        /// DisableActivator array replaces the Names entry.
        /// </summary>
        private void UpdateJavaScriptBlocks()
        {
            if (this.javaScriptBlocks != null && this.javaScriptBlocks.Count > 0)
            {
                PdfCosDictionary documentNameDictionary = this.pdfFile.TrailerDictionary[PdfNames.Names] as PdfCosDictionary;
                if (documentNameDictionary == null)
                {
                    documentNameDictionary = new PdfCosDictionary();
                    this.pdfFile.TrailerDictionary[PdfNames.Names] = documentNameDictionary;
                }

                PdfCosDictionary javaScriptDictionary = documentNameDictionary[PdfNames.JavaScript] as PdfCosDictionary;

                if (javaScriptDictionary == null)
                {
                    javaScriptDictionary = new PdfCosDictionaryContainer();
                    documentNameDictionary[PdfNames.JavaScript] = javaScriptDictionary;
                }

                this.javaScriptBlocks.UpdateCosDictionary();

                javaScriptDictionary[PdfNames.Names] = this.javaScriptBlocks.DisableActivator;
            }
        }

        /// <summary>
        /// Runs only when destinations exist. The Names and Dests dictionaries are created on
        /// demand, and the collection's dictionary becomes the Names entry.
        /// </summary>
        private void UpdateNamedDestinations()
        {
            if (this.namedDestinations != null && this.namedDestinations.Count > 0)
            {
                PdfCosDictionary documentNameDictionary = this.pdfFile.TrailerDictionary[PdfNames.Names] as PdfCosDictionary;
                if (documentNameDictionary == null)
                {
                    documentNameDictionary = new PdfCosDictionary();
                    this.pdfFile.TrailerDictionary[PdfNames.Names] = documentNameDictionary;
                }

                PdfCosDictionary destNameDictionary = documentNameDictionary[PdfNames.Dests] as PdfCosDictionary;

                if (destNameDictionary == null)
                {
                    destNameDictionary = new PdfCosDictionaryContainer();
                    documentNameDictionary[PdfNames.Dests] = destNameDictionary;
                }

                this.namedDestinations.UpdateCosDictionary();

                destNameDictionary[PdfNames.Names] = this.namedDestinations.Dictionary;
                // Kids is cleared, so the tree written consists only of the Names entry set just
                // above.
                destNameDictionary[PdfNames.Kids] = null;
            }
        }

        /// <summary>
        /// Follows the pattern of the other Names-tree updates, but sorts the attachments by name
        /// before NamesArray is written, because a PDF name tree keeps its keys in sorted order.
        /// </summary>
        protected override void UpdateFileAttachments()
        {
            if (this.fileAttachments != null && this.fileAttachments.Count > 0)
            {
                PdfCosDictionary documentNameDictionary = this.pdfFile.TrailerDictionary[PdfNames.Names] as PdfCosDictionary;
                if (documentNameDictionary == null)
                {
                    documentNameDictionary = new PdfCosDictionary();
                    this.pdfFile.TrailerDictionary[PdfNames.Names] = documentNameDictionary;
                }

                PdfCosDictionary embeddedFilesDictionary = documentNameDictionary[PdfNames.EmbeddedFiles] as PdfCosDictionary;

                if (embeddedFilesDictionary == null)
                {
                    embeddedFilesDictionary = new PdfCosDictionaryContainer();
                    documentNameDictionary[PdfNames.EmbeddedFiles] = embeddedFilesDictionary;
                }

                this.fileAttachments.SortByName();

                embeddedFilesDictionary[PdfNames.Names] = this.fileAttachments.NamesArray;
            }
        }

        /// <summary>
        /// Acts only on an Outlines dictionary that carries the marker key LoadOutline adds when it
        /// had to create the dictionary, so a loaded Outlines dictionary is not touched. If no
        /// items were added, the created dictionary is removed from TrailerDictionary. In both
        /// cases the marker is removed, and TrailerDictionary's IsDirty is restored afterwards.
        /// </summary>
        private void UpdateOutline()
        {
            PdfCosDictionary outlinesCosDictionary = this.pdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;

            if (outlinesCosDictionary != null && outlinesCosDictionary["/Source:MIVOZA.Pdf"] != null)
            {
                bool depth_flag = this.pdfFile.TrailerDictionary.IsDirty;

                if (this.outline.Count == 0)
                {
                    this.pdfFile.TrailerDictionary[PdfNames.Outlines] = null;
                }

                outlinesCosDictionary["/Source:MIVOZA.Pdf"] = null;
                this.pdfFile.TrailerDictionary.IsDirty = depth_flag;
            }
        }

        /// <summary>
        /// An empty collection removes PageLabels and restores TrailerDictionary's IsDirty. A
        /// non-empty one is left for the collection's own dictionary to carry.
        /// </summary>
        private void UpdatePageLabels()
        {
            if (this.pageLabelingCollection.Count == 0)
            {
                bool depth_flag = this.pdfFile.TrailerDictionary.IsDirty;
                this.pdfFile.TrailerDictionary[PdfNames.PageLabels] = null;
                this.pdfFile.TrailerDictionary.IsDirty = depth_flag;
            }
        }

        private void UpdateXmpMetadata()
        {
            // With the PDF/A schema on, the metadata is written even without document information,
            // so that it carries the PDF/A identification; its own values are then kept.
            if (this.xmpMetadata != null && (this.documentInformation != null || this.xmpMetadata.AppendPdfaSchema))
            {
                // OrderContext receives the document information, which is null here when only the
                // PDF/A schema flag allowed the call.
                this.xmpMetadata.OrderContext(this.documentInformation);
            }
        }

        /// <summary>
        /// Turns the optional content groups into the default configuration before writing. Each
        /// group is sorted into OnList or OffList and, if locked, LockedList. Order is rebuilt from
        /// DisplayTree, and groups whose view, print or export state is not the default are
        /// collected into per-event usage dictionaries under AS. Without groups, OCProperties is
        /// removed.
        /// </summary>
        private void UpdateOptionalContentProperties()
        {
            // The dirty flag is captured here but restored only in the branch that removes
            // OCProperties.
            bool depth_flag = this.pdfFile.TrailerDictionary.IsDirty;

            if (this.optionalContentProperties != null && this.optionalContentProperties.OcgList.Count > 0)
            {
                PdfCosArray viewOn = new PdfCosArray();
                PdfCosArray printOn = new PdfCosArray();
                PdfCosArray exportOn = new PdfCosArray();

                for (int i = 0; i < this.optionalContentProperties.OcgList.Count; i++)
                {
                    // Each group goes into exactly one of OnList or OffList according to
                    // DefaultState, and locked groups are also added to LockedList.
                    if (this.optionalContentProperties.OcgList[i].DefaultState == PdfOptionalContentGroupDefaultState.On)
                    {
                        this.optionalContentProperties.OnList.Add(this.optionalContentProperties.OcgList[i]);
                    }
                    else
                    {
                        this.optionalContentProperties.OffList.Add(this.optionalContentProperties.OcgList[i]);
                    }

                    if (this.optionalContentProperties.OcgList[i].Locked == true)
                    {
                        this.optionalContentProperties.LockedList.Add(this.optionalContentProperties.OcgList[i]);
                    }

                    // A group is listed for an event only when its state differs from that event's
                    // default. For example, a group whose PrintState is not PrintWhenVisible is
                    // listed for Print.
                    if (this.optionalContentProperties.OcgList[i].VisibilityState != PdfOptionalContentGroupVisibilityState.VisibleWhenOn)
                    {
                        viewOn.Add(this.optionalContentProperties.OcgList[i].CosDictionary);
                    }

                    if (this.optionalContentProperties.OcgList[i].PrintState != PdfOptionalContentGroupPrintState.PrintWhenVisible)
                    {
                        printOn.Add(this.optionalContentProperties.OcgList[i].CosDictionary);
                    }

                    if (this.optionalContentProperties.OcgList[i].ExportState != PdfOptionalContentGroupExportState.ExportWhenVisible)
                    {
                        exportOn.Add(this.optionalContentProperties.OcgList[i].CosDictionary);
                    }
                }

                // The default configuration D has to exist in the OC dictionary, because it is
                // written to directly. Its Order is rebuilt from DisplayTree on every save.
                PdfCosDictionary config = this.optionalContentProperties.CosDictionary[PdfNames.D] as PdfCosDictionary;

                config[PdfNames.Order] = this.optionalContentProperties.DisplayTree.Nodes.BuildOrderArray();

                PdfCosArray applyArray = null;

                // AS is created only when at least one event list has entries. Otherwise any AS
                // already present in D is left as it was.
                if (viewOn.Length > 0 || printOn.Length > 0 || exportOn.Length > 0)
                {
                    applyArray = new PdfCosArray();
                    config[PdfNames.AS] = applyArray;
                }

                if (viewOn.Length > 0)
                {
                    // Each usage dictionary names its event, the groups it affects and a
                    // one-element Category array with the same name. With two groups listed for
                    // View and none for Print or Export, AS holds a single dictionary whose OCGs
                    // has two entries.
                    PdfCosArray categoryArray = new PdfCosArray();

                    categoryArray.Add(PdfNames.View);

                    PdfCosDictionary cosDictionary = new PdfCosDictionary();

                    cosDictionary[PdfNames.Event] = PdfNames.View;
                    cosDictionary[PdfNames.OCGs] = viewOn;
                    cosDictionary[PdfNames.Category] = categoryArray;

                    applyArray.Add(cosDictionary);
                }

                if (printOn.Length > 0)
                {
                    PdfCosArray categoryArray = new PdfCosArray();

                    categoryArray.Add(PdfNames.Print);

                    PdfCosDictionary cosDictionary = new PdfCosDictionary();

                    cosDictionary[PdfNames.Event] = PdfNames.Print;
                    cosDictionary[PdfNames.OCGs] = printOn;
                    cosDictionary[PdfNames.Category] = categoryArray;

                    applyArray.Add(cosDictionary);
                }

                if (exportOn.Length > 0)
                {
                    PdfCosArray categoryArray = new PdfCosArray();

                    categoryArray.Add(PdfNames.Export);

                    PdfCosDictionary cosDictionary = new PdfCosDictionary();

                    cosDictionary[PdfNames.Event] = PdfNames.Export;
                    cosDictionary[PdfNames.OCGs] = exportOn;
                    cosDictionary[PdfNames.Category] = categoryArray;

                    applyArray.Add(cosDictionary);
                }
            }
            else
            {
                // Reached with no groups or with no optional content properties at all. The entry
                // is removed, and the dirty flag captured above is restored.
                this.pdfFile.TrailerDictionary[PdfNames.OCProperties] = null;
                this.pdfFile.TrailerDictionary.IsDirty = depth_flag;
            }
        }

        /// <summary>
        /// Save PDF document into specific stream.
        /// </summary>
        /// <param name="stream">Stream to save PDF into.</param>
        /// <param name="securityHandler">Security handler to encrypt data.</param>
        /// <param name="enableObjectCompression">Indicates whether objects should be compressed.</param>
        public override void Save(Stream stream, PdfSecurityHandler securityHandler, bool enableObjectCompression)
        {
            // FreeIcon prepares the pages and runs the document-level updates before anything is
            // written. BeforeWrite and AfterWrite surround the write itself.
            this.FreeIcon();

            this.BeforeWrite();

            // The security handler gets the document id and is prepared before either write path
            // uses it.
            if (securityHandler != null)
            {
                securityHandler.DocumentId = this.id;
                securityHandler.PrepareEncryption();
            }

            // A document opened with a features argument is saved as an incremental update based
            // on originalDocumentVersion, and enableObjectCompression is not passed on that path.
            // Every other document is written whole.
            if (this.documentFeatures != null)
            {
                this.pdfFile.AppendIncrementalUpdate(stream, this.id, securityHandler, this.originalDocumentVersion);
            }
            else
            {
                this.pdfFile.WriteDocument(stream, this.id, securityHandler, enableObjectCompression);
            }

            this.AfterWrite(stream);
        }

        /// <summary>
        /// Save PDF document into specific stream.
        /// </summary>
        /// <param name="stream">Stream to save PDF into.</param>
        public void BeginSave(Stream stream)
        {
            // Same as the overload below with no security handler.
            this.BeginSave(stream, null);
        }

        /// <summary>
        /// Save PDF document into specific stream.
        /// </summary>
        /// <param name="stream">Stream to save PDF into.</param>
        /// <param name="securityHandler">Security handler to encrypt data.</param>
        public void BeginSave(Stream stream, PdfSecurityHandler securityHandler)
        {
            // BeginSave only prepares encryption and creates the writer, and no document update
            // runs here. EndSave has to follow on the same instance, since it reads
            // pdfIncrementalWriter.
            if (securityHandler != null)
            {
                securityHandler.DocumentId = this.id;
                securityHandler.PrepareEncryption();
            }

            // The writer is always created with originalDocumentVersion, whether or not features
            // were given, unlike Save, which picks between two paths.
            this.pdfIncrementalWriter = this.pdfFile.CreateWriter(stream, securityHandler, this.originalDocumentVersion);
        }

        /// <summary>
        /// Runs the document-level updates, then completes the writer started by BeginSave with the
        /// document id and passes the writer's DocumentStream to AfterWrite.
        /// </summary>
        public void EndSave()
        {
            this.UpdateDocumentObjects();

            this.BeforeWrite();

            this.pdfFile.CompleteWrite(this.pdfIncrementalWriter, this.id);

            this.AfterWrite(this.pdfIncrementalWriter.DocumentStream);
        }

        /// <summary>
        /// Returns the length of the table built at load, empty slots included, or 0 when no table
        /// exists. Objects created after loading are not counted.
        /// </summary>
        public int GetCosObjectCount()
        {
            int totalObjects = 0;

            if (this.cosObjects != null)
            {
                totalObjects = this.cosObjects.Length;
            }

            return totalObjects;
        }

        /// <summary>
        /// Get the instance of object by object's number.
        /// </summary>
        /// <param name="objectNumber">The object's number.</param>
        /// <returns>Returns the object with the specified number, or null if there is none.</returns>
        public PdfCosObject GetCosObjectByNumber(uint objectNumber)
        {
            // Numbers at or beyond the table length return null, as do numbers whose slot was
            // empty at load. Being unsigned, the number cannot be negative.
            PdfCosObject result = null;

            if (objectNumber < this.cosObjects.Length)
            {
                result = this.cosObjects[objectNumber];
            }

            return result;
        }

        /// <summary>
        /// Initializes a new document.
        /// </summary>
        /// <param name="file">The main PDF container.</param>
        protected override void InitDocument(PdfFile file)
        {
            // The base class runs first. Then the security handler is taken from the file, and
            // each part is loaded according to the features.
            base.InitDocument(file);

            this.securityHandler = file.SecurityHandler;

            PdfDocumentFeatures documentFeatures = this.documentFeatures;

            if (documentFeatures == null)
            {
                // When no features were given, a full-features object is used here, and the
                // documentFeatures field stays null, which later selects the full-rewrite save
                // path.
                documentFeatures = new PdfDocumentFeatures(true);
            }

            // The Perms entry is removed from TrailerDictionary on every load.
            file.TrailerDictionary[PdfNames.Perms] = null;

            // Load document pages.
            if (documentFeatures.EnablePages)
            {
				// Pages are loaded first because outline, form, link, named-destination, action
				// and optional-content loading all look up pages in this collection.
				this.pages = new PdfPageCollection(this, documentFeatures.EnablePageGraphics, documentFeatures.EnablePageAnnotations, documentFeatures.EnableDocumentFormFields);
            }

            // Extensions are read whatever the features are.
            this.LoadExtensions();

            // Load document outline.
            if (documentFeatures.EnableDocumentOutline)
            {
                this.LoadOutline();
            }

            // Load document form.
            if (documentFeatures.EnablePages && documentFeatures.EnableDocumentFormFields)
            {
                // The form is loaded only when pages are loaded too.
                this.LoadForm(file.TrailerDictionary);
            }

            // Load page annotations.
            if (documentFeatures.EnablePages && documentFeatures.EnablePageAnnotations)
            {
                // Links are bound to pages only when both pages and their annotations are loaded.
                this.CorrectLinks();
            }

            // Load file attachments.
			if (documentFeatures.EnableDocumentFileAttachments)
			{
				this.LoadFileAttachments();
			}

			// Load named destinations.
			if (documentFeatures.EnableDocumentNamedDestinations)
			{
				this.LoadNamedDestinations();
			}

			//  Load JavaScript fragments.
			if (documentFeatures.EnableDocumentJavaScriptFragments)
			{
				this.LoadJavaScriptFragments();
			}

            // Load page labeling ranges.
            this.LoadPageLabelingRanges();

            // Load document actions.
            this.LoadActions();

            // Load output intents.
            this.LoadOutputIntents();

            // Load optional content properties.
            this.LoadOptionalContentProperties();

            // Load document information, viewer preferences and XMP metadata.
            this.LoadDocumentProperties();

            // A DSS dictionary, when present, is wrapped as the document security store.
            PdfCosDictionary dss_dictionary = this.pdfFile.TrailerDictionary[PdfNames.DSS] as PdfCosDictionary;

            if (dss_dictionary != null)
            {
                this.documentSecurityStore = new PdfDocumentSecurityStore(dss_dictionary);
            }

            // Load-time edits to TrailerDictionary, such as the Perms removal, the new /AF array
            // or a created Outlines dictionary, are not left marked as changes.
            this.pdfFile.TrailerDictionary.IsDirty = false;

            // With features given and 120 structure objects, this becomes 120; without features it
            // stays 1.
            this.originalDocumentVersion = 1;

            if (this.documentFeatures != null)
            {
                this.originalDocumentVersion = this.pdfFile.PdfStructure.Objects.Length;
            }

            // Update COS objects.
            if (this.pdfFile.PdfStructure != null)
            {
                // One slot per structure object: slot i holds the ObjectEncryptionKey of object i,
                // and null objects leave null slots.
                this.cosObjects = new PdfCosObject[this.pdfFile.PdfStructure.Objects.Length];

                for (int i = 0; i < this.cosObjects.Length; i++)
                {
                    if (this.pdfFile.PdfStructure.Objects[i] != null)
                    {
                        this.cosObjects[i] = this.pdfFile.PdfStructure.Objects[i].ObjectEncryptionKey;
                    }
                }
            }
        }

        /// <summary>
        /// Only the ADBE developer entry is read, so extensions under other IDs do not appear in
        /// VersionExtension.
        /// </summary>
        private void LoadExtensions()
        {
            PdfCosDictionary extensions = this.pdfFile.TrailerDictionary[PdfNames.Extensions] as PdfCosDictionary;

            if (extensions != null)
            {
                PdfCosDictionary ADBE_extension = extensions[PdfNames.ADBE] as PdfCosDictionary;

                if (ADBE_extension != null)
                {
                    this.versionExtension = new PdfVersionExtension(ADBE_extension);
                }
            }
        }

        /// <summary>
        /// Binds the direct destinations of link annotations to loaded page objects by mapping
        /// their first array element, the page dictionary, to a page index. A GoTo action with a
        /// non-named destination is handled first. Otherwise the annotation's own destination is
        /// used if it is direct.
        /// </summary>
        private void CorrectLinks()
        {
            for (int i = 0; this.pages != null && i < this.pages.Count; i++)
            {
                // LoadPane runs on each page before its Annotations are read.
                this.pages[i].LoadPane();

                PdfAnnotationCollection annotations = this.pages[i].Annotations;

                for (int j = 0; j < annotations.Count; j++)
                {
                    PdfLinkAnnotation linkAnnotation = annotations[j] as PdfLinkAnnotation;

                    if (linkAnnotation != null)
                    {
                        PdfGoToAction gotoAction = linkAnnotation.Action as PdfGoToAction;

                        if (gotoAction != null && gotoAction.Destination != null && gotoAction.Destination.Type != PdfDestinationType.NamedDestination)
                        {
                            PdfCosDictionary pageDictionary = gotoAction.Destination.DestinationArray[0] as PdfCosDictionary;

                            if (pageDictionary != null)
                            {
                                int pageIndex = this.pages.GetPageIndex(pageDictionary);

                                // An index of -1 or one past the end leaves Page unset.
                                if (pageIndex != -1 && pageIndex < this.pages.Count)
                                {
                                    (gotoAction.Destination as PdfPageDirectDestination).Page = this.pages[pageIndex];
                                }
                            }
                        }
                        else
                        {
                            PdfPageDirectDestination pageDestination = linkAnnotation.Destination as PdfPageDirectDestination;

                            if (pageDestination != null)
                            {
                                PdfCosDictionary pageDictionary = pageDestination.DestinationArray[0] as PdfCosDictionary;

                                if (pageDictionary != null)
                                {
                                    int pageIndex = this.pages.GetPageIndex(pageDictionary);

                                    if (pageIndex != -1 && pageIndex < this.pages.Count)
                                    {
                                        pageDestination.Page = this.pages[pageIndex];
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Loads the top-level outline from the Outlines dictionary's First chain. When the
        /// document has no Outlines dictionary, an empty one is created and marked, so that
        /// UpdateOutline can drop it at save if nothing was added.
        /// </summary>
        private void LoadOutline()
        {
            this.outline = new PdfOutlineItemCollection(null);
			this.outline.Document = this;

            // Search existing outline dictionary in the PDF document.
            PdfCosDictionary outlinesCosDictionary = this.pdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;

            // If the document outline dictionary already exists in the PDF document, load the outline.
            if (outlinesCosDictionary != null)
            {
                PdfCosDictionary firstOutlineItemCosDictionary = outlinesCosDictionary[PdfNames.First] as PdfCosDictionary;

                this.LoadOutline(firstOutlineItemCosDictionary, this.outline);
                // IsDirty is reset after loading, so that filling the collection does not count as
                // a change to the Outlines dictionary.
                outlinesCosDictionary.IsDirty = false;

                return;
            }

            // If the document outline dictionary does not exist in the PDF document, create new one so the outline
            // can be populated by user when the document will be saved.
            outlinesCosDictionary = new PdfCosDictionaryContainer();
            outlinesCosDictionary[PdfNames.Type] = PdfNames.Outlines;
            outlinesCosDictionary[PdfNames.Count] = new PdfCosNumber(0d);

            // Assign unusual outline element "Source" to stop "Outlines" cosDictionary automatically removal when it not used.
            outlinesCosDictionary["/Source:MIVOZA.Pdf"] = new PdfCosBoolean(true);

            // The new dictionary starts clean; UpdateOutline removes it on save if no items were
            // added.
            outlinesCosDictionary.IsDirty = false;
            this.pdfFile.TrailerDictionary[PdfNames.Outlines] = outlinesCosDictionary;
        }

        /// <summary>
        /// Walks one sibling chain through Next and adds an item for each dictionary to the
        /// collection. Each item's direct destination, or its GoTo action's direct destination, is
        /// bound to a loaded page, and children are loaded recursively from First.
        /// </summary>
        private void LoadOutline(PdfCosDictionary outlineItemDictionary, PdfOutlineItemCollection outlineItemCollection)
        {
            // IsProc stays true while items are added from existing dictionaries.
            outlineItemCollection.IsProc = true;

            while (outlineItemDictionary != null)
            {
                // Next is read before the item is built and added, so the chain continues from the
                // link stored in the file.
                PdfCosDictionary nextOutlineItemDictionary = outlineItemDictionary[PdfNames.Next] as PdfCosDictionary;

                PdfOutlineItem outlineItem = new PdfOutlineItem(outlineItemDictionary);

                outlineItemCollection.Add(outlineItem);

                // After each Add, the owning item's dictionary is marked clean again, so the
                // loaded tree starts unmodified.
                if (outlineItemCollection.OutlineItem != null)
                {
                    outlineItemCollection.OutlineItem.CosDictionary.IsDirty = false;
                }

                PdfPageDirectDestination destination = outlineItem.Destination as PdfPageDirectDestination;

                // Try to reassociate direct destination with the loaded page.
                if (destination != null)
                {
                    PdfCosDictionary pageDictionary = destination.DestinationArray[0] as PdfCosDictionary;

                    if (pageDictionary != null)
                    {
                        // Pages are matched by reference equality with ContentStreamContainer. The
                        // first match wins, and no match leaves Page unset.
                        for (int i = 0; i < this.pages.Count; i++)
                        {
                            if (pageDictionary == this.pages[i].ContentStreamContainer)
                            {
                                destination.Page = this.pages[i];
                                break;
                            }
                        }
                    }
                }
                else
                {
                    // Try to reassociate destination on the goto action (compliant PDF documents must have either destination or action go to).
                    PdfGoToAction action = outlineItem.Action as PdfGoToAction;
                    if (action != null)
                    {
                        destination = action.Destination as PdfPageDirectDestination;

                        if (destination != null)
                        {
                            PdfCosDictionary pageDictionary = destination.DestinationArray[0] as PdfCosDictionary;
                            if (pageDictionary != null)
                            {
                                for (int i = 0; i < this.pages.Count; i++)
                                {
                                    if (pageDictionary == this.pages[i].ContentStreamContainer)
                                    {
                                        destination.Page = this.pages[i];
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }

                // Children are loaded depth first before the next sibling: for A then B, where A
                // has child C, the order is A, C, B.
                PdfCosDictionary childOutlineItemDictionary = outlineItemDictionary[PdfNames.First] as PdfCosDictionary;

                this.LoadOutline(childOutlineItemDictionary, outlineItem.Items);

                outlineItemDictionary = nextOutlineItemDictionary;

                // The item's dictionary is marked clean only after its whole subtree is loaded.
                outlineItem.CosDictionary.IsDirty = false;
            }

            // Release assigning CosDictionary without update.
            outlineItemCollection.IsProc = false;
        }

        /// <summary>
        /// BuildTree runs right after the form is created from TrailerDictionary, once pages exist.
        /// </summary>
        private void LoadForm(PdfCosDictionary trailer)
        {
            this.form = new PdfForm(this, trailer);
            this.form.BuildTree();
        }

        /// <summary>
        /// Wraps OpenAction and the five AA entries in action objects, binding a GoTo open action's
        /// direct destination to a loaded page.
        /// </summary>
        private void LoadActions()
        {
            // Load open document action.
            PdfCosDictionary openDocumentActionDictionary = this.pdfFile.TrailerDictionary[PdfNames.OpenAction] as PdfCosDictionary;
            if (openDocumentActionDictionary != null)
            {
                this.openAction = PdfAction.CreateAction(openDocumentActionDictionary);

                // As for outline items and links, a direct destination is bound to the loaded page.
                PdfGoToAction gotoAction = this.openAction as PdfGoToAction;
                PdfPageDirectDestination destination = gotoAction != null ? gotoAction.Destination as PdfPageDirectDestination : null;
                // Binding needs loaded pages; with pages disabled, the destination stays unbound.
                if (destination != null && this.pages != null)
                {
                    int pageIndex = this.pages.GetPageIndex(destination.DestinationArray[0] as PdfCosDictionary);
                    if (pageIndex != -1)
                    {
                        destination.Page = this.pages[pageIndex];
                    }
                }
            }

            // Load document level additional actions.
            PdfCosDictionary AA_Dictionary = this.pdfFile.TrailerDictionary[PdfNames.AA] as PdfCosDictionary;
            if (AA_Dictionary != null)
            {
                // Each entry is created with CreateAction and kept only if it is a JavaScript
                // action. Any other action type leaves the field null while its AA entry remains
                // in the file.
                PdfCosDictionary document_close_dict = AA_Dictionary[PdfNames.WC] as PdfCosDictionary;
                if (document_close_dict != null)
                {
                    this.WC = PdfAction.CreateAction(document_close_dict) as PdfJavaScriptAction;
                }

                PdfCosDictionary document_save_dict = AA_Dictionary[PdfNames.WS] as PdfCosDictionary;
                if (document_save_dict != null)
                {
                    this.WS = PdfAction.CreateAction(document_save_dict) as PdfJavaScriptAction;
                }

                PdfCosDictionary did_save_dict = AA_Dictionary[PdfNames.DS] as PdfCosDictionary;
                if (did_save_dict != null)
                {
                    this.DS = PdfAction.CreateAction(did_save_dict) as PdfJavaScriptAction;
                }

                PdfCosDictionary doc_print_dict = AA_Dictionary[PdfNames.WP] as PdfCosDictionary;
                if (doc_print_dict != null)
                {
                    this.WP = PdfAction.CreateAction(doc_print_dict) as PdfJavaScriptAction;
                }

                PdfCosDictionary did_print_dict = AA_Dictionary[PdfNames.DP] as PdfCosDictionary;
                if (did_print_dict != null)
                {
                    this.DP = PdfAction.CreateAction(did_print_dict) as PdfJavaScriptAction;
                }
            }
        }

        /// <summary>
        /// Each property is wrapped only when its source exists. DocumentInformation comes from the
        /// file's document information dictionary and the others from TrailerDictionary, and
        /// Metadata is picked up only when it is a stream.
        /// </summary>
        private void LoadDocumentProperties()
        {
            // Document information.
            if (this.pdfFile.DocumentInformationDictionary != null)
            {
                this.documentInformation = new PdfDocumentInformation(this.pdfFile.DocumentInformationDictionary);
            }

            PdfCosDictionary trailerPreferences = this.pdfFile.TrailerDictionary[PdfNames.ViewerPreferences] as PdfCosDictionary;
            if (trailerPreferences != null)
            {
                this.viewerPreferences = new PdfViewerPreferences(trailerPreferences);
            }

            // Document XMP metadata.
            PdfCosStream metadata = this.pdfFile.TrailerDictionary[PdfNames.Metadata] as PdfCosStream;
            if (metadata != null)
            {
                this.xmpMetadata = new PdfXmpMetadata(metadata);
            }
        }

        private void LoadJavaScriptFragments()
        {
            // The collection reads its blocks from TrailerDictionary itself.
            this.javaScriptBlocks = new PdfJavaScriptBlockCollection(this.pdfFile.TrailerDictionary);
        }

        private void LoadNamedDestinations()
        {
			// Direct destinations are then bound by mapping the page dictionary's
			// OriginalObjectNumber to a page index through PdfStructure. A negative result leaves
			// Page unset, and page entries that are not PdfCosDictionaryContainer are skipped.
			this.namedDestinations = new PdfNamedDestinationCollection(this.pdfFile.TrailerDictionary, false);
			
			for (int i = 0; i < this.namedDestinations.Count; i++)
			{
				PdfPageDirectDestination pageDirectDestination = namedDestinations[i].Destination as PdfPageDirectDestination;

				if (pageDirectDestination != null)
				{
					PdfCosDictionaryContainer pageDictionary = pageDirectDestination.DestinationArray[0] as PdfCosDictionaryContainer;

					if (pageDictionary != null)
					{
						int idx = this.pdfFile.PdfStructure.GetPageIndex(pageDictionary.OriginalObjectNumber);
						
						if (idx >= 0)
						{
							pageDirectDestination.Page = this.Pages[idx];
						}
					}
				}
			}
        }

        private void LoadFileAttachments()
        {
            // Any existing /AF entry is replaced with a new empty array before the collection is
            // built from TrailerDictionary.
            this.pdfFile.TrailerDictionary["/AF"] = new PdfCosArray();
            this.fileAttachments = new PdfDocumentFileAttachmentCollection(this.pdfFile.TrailerDictionary);
        }

        private void LoadOutputIntents()
        {
            // Output intents are wrapped only when the entry is an array; otherwise the property
            // stays null.
            PdfCosArray outputIntentArray = this.pdfFile.TrailerDictionary[PdfNames.OutputIntents] as PdfCosArray;
            if (outputIntentArray != null)
            {
                this.outputIntentCollection = new PdfOutputIntentCollection(outputIntentArray);
            }
        }

        private void LoadOptionalContentProperties()
        {
            // Nothing is created when OCProperties is missing, so OptionalContentProperties stays
            // null and InsertFile skips layer merging.
            PdfCosDictionary optionalContentPropertiesDictionary = this.pdfFile.TrailerDictionary[PdfNames.OCProperties] as PdfCosDictionary;

            if (optionalContentPropertiesDictionary != null)
            {
                this.optionalContentProperties = new PdfOptionalContentProperties(optionalContentPropertiesDictionary);

                // Group membership is taken from each page's Properties resource, when pages are
                // loaded; entries whose Type is not /OCG are ignored.
                for (int i = 0; this.pages != null && i < this.pages.Count; i++)
                {
                    PdfCosDictionary resources = this.pages[i].CosDictionary[PdfNames.Resources] as PdfCosDictionary;

                    if (resources != null)
                    {
                        PdfCosDictionary properties = resources[PdfNames.Properties] as PdfCosDictionary;

                        if (properties != null)
                        {
                            // AllowChanges is opened only around these additions and closed again
                            // afterwards.
                            this.pages[i].OptionalContentGroups.AllowChanges = true;

                            string[] keys = properties.Keys;

                            foreach (string key in keys)
                            {
                                PdfCosDictionary d = properties[key] as PdfCosDictionary;

                                if (d != null)
                                {
                                    string type = d.GetKeyValueAsString(PdfNames.Type, "");

                                    if (type == "/OCG")
                                    {
                                        // Groups are looked up in OcgList by their dictionary, and
                                        // a dictionary with no group there is skipped.
                                        PdfOptionalContentGroup group = this.optionalContentProperties.OcgList.GetOptionalContentGroupForCosObject(d);
                                        if (group != null)
                                        {
                                            this.pages[i].OptionalContentGroups.Add(group);
                                        }
                                    }
                                }
                            }

                            this.pages[i].OptionalContentGroups.AllowChanges = false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Always creates the collection, even when no PageLabels entry exists; UpdatePageLabels
        /// reads its Count at every save.
        /// </summary>
        private void LoadPageLabelingRanges()
        {
            this.pageLabelingCollection = new PdfPageLabelingRangeCollection(this.pdfFile.TrailerDictionary);
        }

        /// <summary>
        /// Called by Save and EndSave after the document updates and before writing; it has no
        /// body.
        /// </summary>
        private void BeforeWrite()
        {
        }

        /// <summary>
        /// Called after writing with the stream that was written to; it also has no body.
        /// </summary>
        private void AfterWrite(Stream stream)
        {
        }
    }
}
