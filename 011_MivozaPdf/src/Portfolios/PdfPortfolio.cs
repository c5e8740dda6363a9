using System;
using System.Globalization;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Security;



namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents a PDF portfolio.
    /// </summary>
    public class PdfPortfolio : PdfDocument
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPortfolio"/> class.
        /// </summary>
        public PdfPortfolio()
        {
            pdfFile = new PdfFile();
            InitDocument(pdfFile);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPortfolio"/> class for the specified stream.
        /// </summary>
        /// <param name="stream">The stream positioned at the begining of the PDF document.</param>
        /// <exception cref="ArgumentNullException">Stream is null or its length equals to zero.</exception>
        /// <exception cref="PdfDocumentException">Invalid PDF document structure.</exception>
        /// <exception cref="PdfDocumentException">PDF document is encrypted and requires a password.</exception>
        /// <exception cref="PdfException">PDF document is encrypted and stream does not contain password for empty user password.</exception>
        /// <exception cref="PdfException">PDF document does not contain cross-reference table.</exception>
        /// <exception cref="PdfException">This version of PDF document is not supported.</exception>
        /// <exception cref="PdfException">Invalid PDF document structure.</exception>
        /// <exception cref="PdfSecurityException">Unsupported encryption algorithm.</exception>
        /// <exception cref="PdfSecurityException">Unsupported encryption key length.</exception>
        /// <exception cref="IOException">An I/O error occurred.</exception>
        public PdfPortfolio(System.IO.Stream stream)
            : this(stream, null)
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPortfolio"/> class for the specified stream that uses the specified password for encrypted PDF documents.
        /// </summary>
        /// <param name="stream">The stream positioned at the begining of the PDF document. </param>
        /// <param name="password">The password for encrypted PDF documents.</param>
        /// <exception cref="ArgumentNullException">Stream is null or its length equals to zero.</exception>
        /// <exception cref="PdfDocumentException">Invalid PDF document structure.</exception>
        /// <exception cref="PdfDocumentException">PDF document is encrypted and requires a password.</exception>
        /// <exception cref="PdfException">PDF document is encrypted and stream does not contain password for empty user password.</exception>
        /// <exception cref="PdfException">PDF document does not contain cross-reference table.</exception>
        /// <exception cref="PdfException">This version of PDF document is not supported.</exception>
        /// <exception cref="PdfException">Invalid PDF document structure.</exception>
        /// <exception cref="PdfSecurityException">Unsupported encryption algorithm.</exception>
        /// <exception cref="PdfSecurityException">Unsupported encryption key length.</exception>
        /// <exception cref="IOException">An I/O error occurred.</exception>
        public PdfPortfolio(System.IO.Stream stream, string password)
        {
            pdfFile = new PdfFile(stream, password, null);
            InitDocument(pdfFile);
        }

        /// <summary>
        /// Gets or sets the minimal PDF version required for this document.
        /// </summary>
        /// <remarks>
        /// The functionality provided by PDF may require newer PDF version. This property must be set to the minimal PDF version otherwise resulting PDF document might not be readable in some PDF viewers.
        /// </remarks>
        public PdfVersion PdfVersion
        {
            get
            {
                PdfVersion pdfVersion = PdfVersion.Unknown;

                string pdfVersionName = PdfFile.TrailerDictionary.GetKeyValueAsString("/Version", string.Empty);

                switch (pdfVersionName)
                {
                    case "/1.0": pdfVersion = PdfVersion.Version10; break;
                    case "/1.1": pdfVersion = PdfVersion.Version11; break;
                    case "/1.2": pdfVersion = PdfVersion.Version12; break;
                    case "/1.3": pdfVersion = PdfVersion.Version13; break;
                    case "/1.4": pdfVersion = PdfVersion.Version14; break;
                    case "/1.5": pdfVersion = PdfVersion.Version15; break;
                    case "/1.6": pdfVersion = PdfVersion.Version16; break;
                    case "/1.7": pdfVersion = PdfVersion.Version17; break;
                    case "/2.0": pdfVersion = PdfVersion.Version20; break;
                }

                return pdfVersion;
            }

            set
            {
                if (value == PdfVersion.Unknown)
                {
                    throw new ArgumentOutOfRangeException("PdfVersion", "PdfVersion cannot be set to unknown.");
                }

                // /1.4 is the name used for any value the switch does not list.
                string pdfVersionName = "/1.4";

                switch (value)
                {
                    case PdfVersion.Version10: pdfVersionName = "/1.0"; break;
                    case PdfVersion.Version11: pdfVersionName = "/1.1"; break;
                    case PdfVersion.Version12: pdfVersionName = "/1.2"; break;
                    case PdfVersion.Version13: pdfVersionName = "/1.3"; break;
                    case PdfVersion.Version14: pdfVersionName = "/1.4"; break;
                    case PdfVersion.Version15: pdfVersionName = "/1.5"; break;
                    case PdfVersion.Version16: pdfVersionName = "/1.6"; break;
                    case PdfVersion.Version17: pdfVersionName = "/1.7"; break;
                    case PdfVersion.Version20: pdfVersionName = "/2.0"; break;
                }

                PdfFile.TrailerDictionary[PdfNames.Version] = new PdfCosName(pdfVersionName);
            }
        }

        /// <summary>
        /// Gets or sets the PDF Version extension object.
        /// </summary>
        /// <remarks>
        /// The functionality provided by PDF extensions may require newer PDF version. The version extension can be used to track developer, extension level and minimal PDF version required for the document.
        /// <para>After setting the property to a valid PdfVersionExtension set minimal PDF version via PdfVersion property when modifying the document. </para>
        /// </remarks>
        public PdfVersionExtension VersionExtension
        {
            get
            {
                return internalVersionExtension;
            }

            set
            {
                // Setting the same instance again does nothing. Setting null clears only the level
                // and base version inside the existing ADBE entry and keeps the entry.
                if (internalVersionExtension != value)
                {
                    internalVersionExtension = value;

                    if (internalVersionExtension != null)
                    {
                        PdfCosDictionary extensions = PdfFile.TrailerDictionary[PdfNames.Extensions] as PdfCosDictionary;
                        if (extensions == null)
                        {
                            extensions = new PdfCosDictionary();
                            PdfFile.TrailerDictionary[PdfNames.Extensions] = extensions;
                        }

                        PdfCosDictionary adbe = extensions[PdfNames.ADBE] as PdfCosDictionary;

                        if (adbe == null)
                        {
                            // When no ADBE entry exists, the extension's own dictionary is stored,
                            // so later changes to it show up in the file. When an entry already
                            // exists, only its two values are copied.
                            extensions[PdfNames.ADBE] = internalVersionExtension.DisconnectDockingPane;
                        }
                        else
                        {
                            adbe[PdfNames.ExtensionLevel] = internalVersionExtension.DisconnectDockingPane[PdfNames.ExtensionLevel];
                            adbe[PdfNames.BaseVersion] = internalVersionExtension.DisconnectDockingPane[PdfNames.BaseVersion];
                        }
                    }
                    else
                    {
                        PdfCosDictionary extensions = PdfFile.TrailerDictionary[PdfNames.Extensions] as PdfCosDictionary;
                        if (extensions != null)
                        {
                            PdfCosDictionary adbe = extensions[PdfNames.ADBE] as PdfCosDictionary;
                            if (adbe != null)
                            {
                                adbe[PdfNames.ExtensionLevel] = null;
                                adbe[PdfNames.BaseVersion] = null;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets the collection of embedded files in this <see cref="PdfPortfolio"/> instance.
        /// </summary>
        public PdfPortfolioItemCollection Items
        {
            get
            {
                return portfolioItems;
            }
        }

        /// <summary>
        /// Gets or set the initial view mode to be used when document is open.
        /// </summary>
        public PdfPortfolioDisplayMode DisplayMode
        {
            get
            {
                return collection.DisplayMode;
            }

            set
            {
                collection.DisplayMode = value;
            }
        }

        /// <summary>
        /// Gets or sets the portfolio item that should be initially presented when the document is opened.
        /// </summary>
        public PdfPortfolioItem StartupDocument
        {
            get
            {
                return collection.Initial;
            }

            set
            {
                collection.Initial = value;
            }
        }

        /// <summary>
        /// Gets or sets the collection schema to be used for sorting.
        /// </summary>
        public PdfPortfolioSortInformation SortInformation
        {
            get
            {
                return collection.SortInformation;
            }

            set
            {
                collection.SortInformation = value;
            }
        }

        /// <summary>
        /// Gets or sets the attribute definitions for the collection.
        /// </summary>
        public PdfPortfolioAttributeDefinitions AttributeDefinitions
        {
            get
            {
                return collection.PortfolioAttributeDefinitions;
            }

            set
            {
                collection.PortfolioAttributeDefinitions = value;
            }
        }

        /// <summary>
        /// Gets the collection of folders in this <see cref="PdfPortfolio"/> instance.
        /// </summary>
        public PdfPortfolioFolderCollection Folders
        {
            get
            {
                return collection.PortfolioFolder.Folders;
            }
        }

        /// <summary>
        /// Updates the file attachments.
        /// </summary>
        protected override void UpdateFileAttachments()
        {
            if (collection.PortfolioFolder != null)
            {
                int index = 0;
                // Folder ids are numbered again from 0 before the keys are built, because every
                // key in the name tree includes its folder's id.
                collection.PortfolioFolder.EnumerateID(ref index);
            }

            if (portfolioItems != null && portfolioItems.Count > 0)
            {
                PdfCosDictionary namesDictionary = PdfFile.TrailerDictionary[PdfNames.Names] as PdfCosDictionary;
                if (namesDictionary == null)
                {
                    namesDictionary = new PdfCosDictionary();
                    PdfFile.TrailerDictionary[PdfNames.Names] = namesDictionary;
                }

                PdfCosDictionary efDictionary = namesDictionary[PdfNames.EmbeddedFiles] as PdfCosDictionary;
                if (efDictionary == null)
                {
                    efDictionary = new PdfCosDictionaryContainer();
                    namesDictionary[PdfNames.EmbeddedFiles] = efDictionary;
                }

                // DisableActivator (the names array) alternates key and value, so entry i is the key
                // and entry i + 1 is the file specification of item i / 2.
                for (int i = 0; i < portfolioItems.DisableActivator.Length; i += 2)
                {
                    string folder = "";

                    if (portfolioItems[i / 2].Folder != null)
                    {
                        // Items in a folder get a "<id>" prefix. For example, folder id 2 and file
                        // "a.pdf" give the key "<2>a.pdf".
                        folder = "<" + portfolioItems[i / 2].Folder.ID + ">";
                    }

                    PdfCosString fileName = new PdfCosString(folder + portfolioItems[i / 2].FileName);

                    portfolioItems[i / 2].ValueString = fileName;
                    portfolioItems.DisableActivator[i] = fileName;

                    // /D is rewritten with the new key because the startup file's old key may have
                    // changed after folders were renumbered.
                    if (collection != null && collection.Initial != null &&
                        ReferenceEquals(portfolioItems.DisableActivator[i + 1], collection.Initial.EmbeddedFileParameters.DisconnectDockingPane))
                    {
                        collection.Dictionary[PdfNames.D] = fileName;
                    }
                }

                portfolioItems.DisconnectEditor();
                efDictionary[PdfNames.Names] = portfolioItems.DisableActivator;
            }
        }

        /// <summary>
        /// Saves the document to the specified stream using the specified security handler and optional compression for objects.
        /// </summary>
        /// <param name="stream">The document stream wich should be writable.</param>
        /// <param name="securityHandler">The security handler which performs encryption.</param>
        /// <param name="enableObjectCompression">Indicates whether compressed streams are enabled.</param>
        public override void Save(System.IO.Stream stream, PdfSecurityHandler securityHandler, bool enableObjectCompression)
        {
            // Attachments are rebuilt before writing so the name tree and /D match the current
            // folders and items.
            UpdateFileAttachments();
            pdfFile.WriteDocument(stream, id, securityHandler, enableObjectCompression);
        }

        /// <summary>
        /// Inits the document structure.
        /// </summary>
        /// <param name="file">The PDF file.</param>
        protected override void InitDocument(PdfFile file)
        {
            base.InitDocument(file);

            Random random = new Random();
            // A new 16-byte random file identifier is made for every load or creation and is
            // passed to the writer on save.
            id = new byte[16];
            for (int i = 0; i < id.Length; i++)
            {
                id[i] = (byte)random.Next(256);
            }

            PdfVersionExtension version = new PdfVersionExtension();
            version.Level = 3;
            version.PdfVersion = PdfVersion.Version17;

            // The version extension is set before the collection is set up, so the catalog always
            // gets an extension of level 3 based on PDF 1.7, even for loaded files.
            VersionExtension = version;

            // Viewers are told to open with the attachments panel; any /Perms entry is removed.
            file.TrailerDictionary[PdfNames.PageMode] = PdfNames.UseAttachments;
            file.TrailerDictionary[PdfNames.Perms] = null;

            InitPageCatalog();
            InitCollectionObject();
        }

        //adds one empty page does not have to connect documentation page collection

        private void InitPageCatalog()
        {
            // A portfolio catalog still needs a page tree; when it is empty, one Letter-size page
            // (612 by 792 points) is added directly under the root.
            PdfCosDictionary rootNode = pdfFile.TrailerDictionary[PdfNames.Pages] as PdfCosDictionary;
            if (rootNode == null)
            {
                rootNode = new PdfCosDictionaryContainer();
                rootNode[PdfNames.Type] = PdfNames.Pages;

                pdfFile.TrailerDictionary[PdfNames.Pages] = rootNode;
            }

            int count = rootNode.GetKeyValueAsInteger("/Count", 0);

            if (count == 0)
            {
                rootNode[PdfNames.Count] = new PdfCosNumber(1);

                PdfCosArray kids = new PdfCosArray();
                rootNode[PdfNames.Kids] = kids;
                
                PdfCosDictionaryContainer pageNode = new PdfCosDictionaryContainer();
                pageNode[PdfNames.Type] = PdfNames.Page;
                pageNode[PdfNames.MediaBox] = new PdfCosArray(new double[] { 0d, 0d, 612d, 792d });
                pageNode[PdfNames.Resources] = new PdfCosDictionary();
                pageNode[PdfNames.Parent] = rootNode;

                kids.Add(pageNode);
            }
        }

        private void InitCollectionObject()
        {
            // The items are read from the catalog's name tree before the collection is parsed,
            // because the startup file and folder links are resolved against their names.
            portfolioItems = new PdfPortfolioItemCollection(pdfFile.TrailerDictionary);

            PdfCosDictionary pdfCollection =
              pdfFile.TrailerDictionary[PdfNames.Collection] as PdfCosDictionary;

            if (pdfCollection != null)
            {
                collection = new Pcl.CollectionDictionary(pdfCollection);

                // /D stores the startup file's name-tree key; the last item whose key matches that
                // string becomes the startup document.
                string currentKey = collection.Dictionary.GetKeyValueAsString("/D", string.Empty);

                if (currentKey != string.Empty)
                {
                    for (int i = 0; i < portfolioItems.DisableActivator.Length; i += 2)
                    {
                        PdfCosString pKey = portfolioItems.DisableActivator[i] as PdfCosString;
                        if (pKey != null && pKey.Value == currentKey)
                        {
                            collection.Initial = portfolioItems[i / 2];
                        }
                    }
                }

                if (collection.PortfolioFolder != null)
                {

                    for (int i = 0; i < portfolioItems.DisableActivator.Length; i += 2)
                    {
                        PdfCosString pdfCosCollectionFolder = portfolioItems.DisableActivator[i] as PdfCosString;
                        if (pdfCosCollectionFolder != null)
                        {
                            string collectionFolder = pdfCosCollectionFolder.Value;
                            // A folder prefix has the form "<id>" in the key. For example,
                            // "<3>report.pdf" gives id 3, which is looked up under the root
                            // folder; a key without brackets or with "<>" keeps no folder.
                            int folderStartPosition = collectionFolder.IndexOf("<");
                            int folderEndPosition = collectionFolder.IndexOf(">");

                            if (folderStartPosition != -1 && folderEndPosition != -1 && folderStartPosition < folderEndPosition - 1)
                            {
                                string folder = collectionFolder.Substring(folderStartPosition + 1, folderEndPosition - folderStartPosition - 1);

                                int folderIndex = -1;
                                if (int.TryParse(folder, NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out folderIndex))
                                {
                                    portfolioItems[i / 2].Folder = collection.PortfolioFolder.GetFolder(folderIndex);
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                // A new collection starts in Details display mode and is stored in the catalog
                // straight away.
                collection = new Pcl.CollectionDictionary();
                collection.DisplayMode = PdfPortfolioDisplayMode.Details;

                pdfFile.TrailerDictionary[PdfNames.Collection] = collection.Dictionary;
            }
        }

        private Pcl.CollectionDictionary collection;

        private PdfVersionExtension internalVersionExtension;

        private PdfPortfolioItemCollection portfolioItems;
    }
}
