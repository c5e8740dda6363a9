/*
 * Holds the reader's state and its two ways of building the objects map. Load reads the header and
 * follows the cross-reference data from startxref, while Rebuild scans every token from a given
 * position, records each "num gen obj" it finds and rebuilds trailers from trailer dictionaries
 * and XRef streams. The security, catalog, information and page methods then take their starting
 * entries from trailerStreams[0] and resolve objects through the shared objects array. LoadPages
 * sets pageCount, which every page lookup checks first. FindPage and ResolveReferences are shared
 * helpers for the page and catalog methods of the other part of this class.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;
    using Mivoza.Pdf.Core.Security;

    /// <summary>
    /// Implements old pdf file reader.
    /// </summary>
    internal partial class PdfAdvFileReader
    {
        #region Class fields

        /// <summary>
        /// All reads and seeks go through this wrapper; the parser reads from the same instance, so
        /// the stream position is shared state.
        /// </summary>
        private BufferedPdfStream stream;
        private CosObjectParser parser;
        private PdfSecurityHandler securityHandler;

        /// <summary>
        /// Holds the three characters after the header signature, or stays null if no signature was
        /// found.
        /// </summary>
        private string versionString;
        private long startxPosition;

        /// <summary>
        /// Set when a cross-reference stream was read and exposed as ProcessStub.
        /// </summary>
        private bool knownStream;

        /// <summary>
        /// After Load, element 0 is the trailer of the section startxref points to, followed by
        /// older sections. After Rebuild, element 0 is the last trailer found in the file.
        /// </summary>
        private List<PdfCosStream> trailerStreams;

        private PdfCatalog catalog;
        private PdfCosDictionary optionalContentProperties;
        private PdfCosDictionaryContainer documentInformation;

        /// <summary>
        /// Indexed by object number. A null slot means no entry was read for that number, and each
        /// entry caches its parsed object in ObjectEncryptionKey.
        /// </summary>
        private CrossReferenceEntry[] objects;

        /// <summary>
        /// One shared 1 MiB scratch buffer for tokens, lines and parsing, reused by nearly every
        /// method.
        /// </summary>
        private byte[] buffer = new byte[1 * 1024 * 1024];

        /// <summary>
        /// pageNodes holds page leaves in tree order; pageNodeNumbers holds their original object
        /// numbers and is searched by GetPageIndex.
        /// </summary>
        private List<PdfCosObject> pageNodes;
        private List<Int64> pageNodeNumbers;

        /// <summary>
        /// Taken from the root's /Count by LoadPages; every page accessor rejects indexes outside 0
        /// to pageCount-1.
        /// </summary>
        private int pageCount;

        #endregion


        #region Class constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfAdvFileReader"/> class.
        /// </summary>
        /// <param name="stream">
        /// The file stream.
        /// </param>
        internal PdfAdvFileReader(Stream stream)
        {
            this.stream = new BufferedPdfStream(stream);
            // The parser reads from the buffered wrapper, not the raw stream, so both see the same
            // position.
            this.parser = new CosObjectParser(this.stream);
            this.trailerStreams = new List<PdfCosStream>();
            this.pageNodes = new List<PdfCosObject>();
            this.pageNodeNumbers = new List<long>();
        }

        #endregion


        #region Methods

        /// <summary>
        /// Decodes all streams that has encrypted contents.
        /// </summary>
        internal void InitSecurityHandler(string password)
        {
            // The no-security handler is in place while the Encrypt dictionary is resolved, since
            // that dictionary is read before any key exists. Objects resolved before this call
            // stay cached as they were parsed.
            this.securityHandler = new PdfNoSecurityHandler();

            PdfCosIndirectReference encryptReference = this.trailerStreams[0]["/Encrypt"] as PdfCosIndirectReference;
            if (encryptReference != null)
            {
                PdfCosDictionaryContainer encryptDictionary = this.ResolveReference(encryptReference, this.securityHandler) as PdfCosDictionaryContainer;
                if (encryptDictionary != null)
                {
                    this.ResolveReferences(encryptDictionary, false);
                    byte[] encryptionKeyPart1 = null;
                    PdfCosArray idArray = this.trailerStreams[0]["/ID"] as PdfCosArray;
                    if (idArray != null)
                    {
                        // Only the first element of the trailer's /ID array feeds the handler;
                        // without /ID, null is passed.
                        encryptionKeyPart1 = (idArray[0] as PdfCosString).BinaryValue;
                    }

                    this.securityHandler = PdfStandardSecurityHandler.JoinSymbol(encryptDictionary, encryptionKeyPart1, password);
                    // From here on the parser uses the new handler for the objects it loads.
                    this.parser.SecurityHandler = this.securityHandler;
                }
            }
        }

        /// <summary>
        /// Initializes the standard security handler with the given password and validates it.
        /// </summary>
        /// <param name="password">
        /// The password.
        /// </param>
        /// <param name="mode">
        /// The validation mode.
        /// </param>
        /// <returns>
        /// True if the validation succeeds; otherwise false.
        /// </returns>
        internal bool ValidatePassword(string password, int mode)
        {
            // Without an /Encrypt reference the result is true and the no-security handler is left
            // in place.
            bool supported = true;

            this.securityHandler = new PdfNoSecurityHandler();

            PdfCosIndirectReference encryptReference = this.trailerStreams[0]["/Encrypt"] as PdfCosIndirectReference;
            if (encryptReference != null)
            {
                PdfCosDictionaryContainer encryptDictionary = this.ResolveReference(encryptReference, this.securityHandler) as PdfCosDictionaryContainer;
                if (encryptDictionary != null)
                {
                    this.ResolveReferences(encryptDictionary, false);

                    PdfCosArray idArray = this.trailerStreams[0]["/ID"] as PdfCosArray;
                    byte[] encryptionKeyPart2 = null;
                    if (idArray != null)
                    {
                        encryptionKeyPart2 = (idArray[0] as PdfCosString).BinaryValue;
                    }

                    byte[] keyData1;
                    byte[] keyData2;
                    byte[] keyData3;
                    byte[] keyData4;
                    byte[] keyData5;
                    this.securityHandler = PdfStandardSecurityHandler.ListConnection(encryptDictionary, encryptionKeyPart2, password, out keyData1, out keyData2, out keyData3, out keyData4, out keyData5);

                    // Mode 1 and mode 2 run different checks on the first two out values. Any
                    // other mode skips validation and returns true. Unlike InitSecurityHandler,
                    // the handler is not passed to the parser.
                    switch (mode)
                    {
                        case 1:
                            supported = (this.securityHandler as PdfStandardSecurityHandler).ProcessStub(keyData1, keyData2);
                            break;
                        case 2:
                            supported = (this.securityHandler as PdfStandardSecurityHandler).AllocateMenuItem(keyData1, keyData2);
                            break;

                        default:
                            break;
                    }
                }
            }

            return supported;
        }

        /// <summary>
        /// Loads the document catalog.
        /// </summary>
        internal void LoadCatalog()
        {
            // The root reference must come from the newest trailer; a direct dictionary there is
            // treated as missing.
            PdfCosIndirectReference rootReference = this.trailerStreams[0][PdfNames.Root] as PdfCosIndirectReference;
            if (rootReference == null)
            {
                throw new PdfInvalidDataException("Root entry is missing in file trailer.");
            }

            PdfCosDictionaryContainer catalog = this.ResolveReference(rootReference, this.securityHandler) as PdfCosDictionaryContainer;
            if (catalog == null)
            {
                throw new PdfInvalidDataException("Root object is missing in Pdf file.");
            }

            // The catalog wrapper takes over the object numbers of the container it wraps.
            this.catalog = new PdfCatalog(catalog);
            this.catalog.ParsedObjectNumber = catalog.ParsedObjectNumber;
            this.catalog.OriginalObjectNumber = catalog.ParsedObjectNumber;

            // The wrapper replaces the cached container, so later resolutions of the root
            // reference return the same PdfCatalog.
            this.objects[catalog.ParsedObjectNumber].ObjectEncryptionKey = this.catalog;
        }

        /// <summary>
        /// Resolves the optional content properties.
        /// </summary>
        internal void ResolveOptionalContentProperties()
        {
            // OCProperties
            this.optionalContentProperties = this.catalog[PdfNames.OCProperties] as PdfCosDictionary;
            // The resolved OCProperties dictionary is kept in the field but not written back into
            // the catalog, unlike D, ON, OFF and Locked below.
            if (this.optionalContentProperties == null)
            {
                PdfCosIndirectReference reference = this.catalog[PdfNames.OCProperties] as PdfCosIndirectReference;
                if (reference != null)
                {
                    this.optionalContentProperties = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                }
            }

            if (this.optionalContentProperties != null)
            {
                PdfCosDictionary d = this.optionalContentProperties[PdfNames.D] as PdfCosDictionary;
                if (d == null)
                {
                    PdfCosIndirectReference reference = this.optionalContentProperties[PdfNames.D] as PdfCosIndirectReference;
                    if (reference != null)
                    {
                        d = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                        if (d != null)
                        {
                            this.optionalContentProperties[PdfNames.D] = d;
                        }
                    }
                }

                if (d != null)
                {
                    // ON, OFF and Locked are resolved one level and stored back into D; the
                    // optional content groups they list stay references.
                    PdfCosArray on = d[PdfNames.ON] as PdfCosArray;
                    if (on == null)
                    {
                        PdfCosIndirectReference reference = d[PdfNames.ON] as PdfCosIndirectReference;
                        if (reference != null)
                        {
                            on = this.ResolveReference(reference, this.securityHandler) as PdfCosArray;
                            if (on != null)
                            {
                                d[PdfNames.ON] = on;
                            }
                        }
                    }

                    PdfCosArray off = d[PdfNames.OFF] as PdfCosArray;
                    if (off == null)
                    {
                        PdfCosIndirectReference reference = d[PdfNames.OFF] as PdfCosIndirectReference;
                        if (reference != null)
                        {
                            off = this.ResolveReference(reference, this.securityHandler) as PdfCosArray;
                            if (off != null)
                            {
                                d[PdfNames.OFF] = off;
                            }
                        }
                    }

                    PdfCosArray locked = d[PdfNames.Locked] as PdfCosArray;
                    if (locked == null)
                    {
                        PdfCosIndirectReference reference = d[PdfNames.Locked] as PdfCosIndirectReference;
                        if (reference != null)
                        {
                            locked = this.ResolveReference(reference, this.securityHandler) as PdfCosArray;
                            if (locked != null)
                            {
                                d[PdfNames.Locked] = locked;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Loads document information dictionary.
        /// </summary>
        internal void LoadDocumentInformation()
        {
            PdfCosIndirectReference infoReference = this.trailerStreams[0][PdfNames.Info] as PdfCosIndirectReference;
            if (infoReference != null)
            {
                // A result that is not a PdfCosDictionaryContainer leaves documentInformation
                // null.
                this.documentInformation = this.ResolveReference(infoReference, this.securityHandler) as PdfCosDictionaryContainer;
            }
        }

        internal void LoadPageTree()
        {
            PdfCosDictionary pagesDictionary = this.catalog[PdfNames.Pages] as PdfCosDictionary;
            // NumberPageTree runs first; its pageNodes additions are then discarded, so the final
            // list comes only from CollectPageNodes, along with pageNodeNumbers.
            this.NumberPageTree(pagesDictionary);
            this.pageNodes.Clear();
            this.CollectPageNodes(pagesDictionary);
        }

        /// <summary>
        /// Decodes pages
        /// </summary>
        internal PdfCosDictionary LoadPages()
        {
            // /Pages must still be an indirect reference here, so this runs once, before anything
            // stores the resolved page root in the catalog.
            PdfCosIndirectReference pagesReference = this.catalog[PdfNames.Pages] as PdfCosIndirectReference;
            if (pagesReference == null)
            {
                throw new PdfInvalidDataException("Pages entry is missing in document catalog.");
            }

            PdfCosDictionaryContainer pages = null;
            PdfCosObject obj = this.ResolveReference(pagesReference, this.securityHandler);
            if (obj == null || (obj.Type != PdfCosObjectType.Dictionary && obj.Type != PdfCosObjectType.Cos))
            {
                throw new PdfInvalidDataException("Pages object is missing in Pdf file.");
            }

            // A plain dictionary is wrapped in a container numbered after the reference, so
            // CollectPageNodes and FixPageKids can read OriginalObjectNumber from it.
            if (obj.Type == PdfCosObjectType.Dictionary)
            {
                pages = new PdfCosDictionaryContainer(obj as PdfCosDictionary);
                pages.ParsedObjectNumber = pagesReference.RefValue;
                pages.OriginalObjectNumber = pagesReference.RefValue;
            }
            else
            {
                pages = obj as PdfCosDictionaryContainer;
            }

            this.catalog[PdfNames.Pages] = pages;

            if (pages[PdfNames.Count] != null && pages[PdfNames.Count].Type == PdfCosObjectType.IndirectReference)
            {
                PdfCosObject countObj = this.ResolveReference(pages[PdfNames.Count] as PdfCosIndirectReference, this.securityHandler);
                pages[PdfNames.Count] = countObj;
            }

            // A /Count that is missing or not a number gives 0, and every page accessor then
            // throws for any index.
            this.pageCount = pages.GetKeyValueAsInteger("/Count", 0);

            return pages;
        }

        /// <summary>
        /// Returns the index of the page with the given object number.
        /// </summary>
        /// <param name="objectNumber">
        /// The object number.
        /// </param>
        /// <returns>
        /// The page index, or -1 if no page has this object number.
        /// </returns>
        internal int GetPageIndex(long objectNumber)
        {
            // Returns the page index of an original object number, or -1. Repeated numbers give
            // the first match.
            return this.pageNodeNumbers.IndexOf(objectNumber);
        }

        /// <summary>
        /// Returns number of pages in document.
        /// </summary>
        internal int PageCount
        {
            get
            {
                return this.pageCount;
            }
        }

        /// <summary>
        /// Returns the size of the objects map.
        /// </summary>
        internal long ObjectCount
        {
            get
            {
                return this.objects.Length;
            }
        }

        /// <summary>
        /// Loads document and assign objects positions
        /// </summary>
        /// <returns>
        /// True if document has been successfully processed; otherwise false.
        /// </returns>
        internal bool Load()
        {
            bool supported = false;
            if (this.ReadHeader())
            {
                this.startxPosition = this.FindStartXref();

                // Offsets of 0 or below, including the -1 of a missing startxref, fail before any
                // cross-reference data is read.
                if (this.startxPosition > 0 && this.ReadCrossReferences(this.buffer, this.startxPosition))
                {
                    supported = true;

                    // Every in-use entry must point inside the file. For a 10000-byte stream, an
                    // entry at offset 10000 marks the whole load unsupported.
                    for (int i = 0; i < this.objects.Length; i++)
                    {
                        if (this.objects[i] != null && this.objects[i].BuildAction == 'n')
                        {
                            if (this.objects[i].ObjectNumber < 0 || this.objects[i].ObjectNumber >= this.stream.Length)
                            {
                                supported = false;

                                break;
                            }
                        }
                    }
                }
            }

            return supported;
        }

        /// <summary>
        /// Ensures the objects map holds at least the given number of entries.
        /// </summary>
        private void EnsureObjectCount(long max)
        {
            // Only grows the array, copying existing entries into a larger one so every filled
            // slot keeps its index.
            if (this.objects == null)
            {
                this.objects = new CrossReferenceEntry[max];
            }
            else if (max > this.objects.Length)
            {
                CrossReferenceEntry[] enlargedMap = new CrossReferenceEntry[max];
                Array.Copy(this.objects, 0, enlargedMap, 0, this.objects.Length);

                this.objects = enlargedMap;
            }
        }

        /// <summary>
        /// Finds the page dictionary with the given index.
        /// </summary>
        internal PdfCosDictionary FindPage(int pageNumber)
        {
            if (pageNumber < 0 || pageNumber >= this.pageCount)
            {
                throw new ArgumentOutOfRangeException("pageNumber");
            }

            PdfCosDictionary pages = this.catalog[PdfNames.Pages] as PdfCosDictionary;
            PdfCosArray root = new PdfCosArray();
            root.Add(pages);

            int currentIndex = 0;
            // currentIndex counts the pages passed so far during the depth-first walk.
            PdfCosDictionary page = this.FindPage(pages, pageNumber, ref currentIndex);
            return page;
        }

        /// <summary>
        /// Searches a page tree node for the page with the given index.
        /// </summary>
        private PdfCosDictionary FindPage(PdfCosDictionary node, int pageNumber, ref int currentIndex)
        {
            // A node counts as a page when its /Type is /Page or it has no Kids, and it is
            // returned when the count has reached the wanted index.
            if (node.GetKeyValueAsString("/Type", string.Empty) == "/Page" || node[PdfNames.Kids] == null)
            {
                if (pageNumber == currentIndex)
                {
                    return node;
                }
            }

            // A node without /Count counts as one page. Example: root Count 5 with kids A (Count
            // 2) and B (Count 3), looking for page 3. A's range 0 to 1 misses, so currentIndex
            // becomes 2. B's range 2 to 4 holds 3, so B's leaves are walked: the first at 2 misses
            // and moves the count to 3, and the second matches.
            int count = node.GetKeyValueAsInteger("/Count", 1);
            if (pageNumber >= currentIndex && pageNumber < currentIndex + count)
            {
                PdfCosArray kids = node[PdfNames.Kids] as PdfCosArray;
                if (kids == null)
                {
                    PdfCosIndirectReference reference = node[PdfNames.Kids] as PdfCosIndirectReference;
                    if (reference != null)
                    {
                        kids = this.ResolveReference(reference, this.securityHandler) as PdfCosArray;
                    }
                }

                if (kids == null)
                {
                    return null;
                }

                PdfCosDictionary kid = null;
                for (int i = 0; i < kids.Length; i++)
                {
                    kid = kids[i] as PdfCosDictionary;
                    if (kid == null)
                    {
                        PdfCosIndirectReference reference = kids[i] as PdfCosIndirectReference;
                        if (reference != null)
                        {
                            kid = this.ResolveReference(reference, this.securityHandler) as PdfCosDictionary;
                        }
                    }

                    if (kid == null)
                    {
                        // Kids that do not resolve to dictionaries are skipped without counting,
                        // so later pages shift down.
                        continue;
                    }

                    kid = this.FindPage(kid, pageNumber, ref currentIndex);
                    if (kid != null)
                    {
                        return kid;
                    }
                }
            }
            else
            {
                currentIndex = currentIndex + count;
            }

            return null;
        }

        /// <summary>
        /// Resolves all indirect references reachable from the given object, except page tree nodes.
        /// </summary>
        private void ResolveReferences(PdfCosObject root, bool detachObjects)
        {
            // An explicit stack replaces recursion, so deep nesting does not grow the call stack.
            // Only directly nested and newly resolved containers are pushed.
            Stack<PdfCosObject> stack = new Stack<PdfCosObject>();
            stack.Push(root);

            while (stack.Count > 0)
            {
                PdfCosObject current = stack.Pop();
                switch (current.Type)
                {
                    case PdfCosObjectType.Cos:
                    case PdfCosObjectType.Dictionary:
                        // With detaching, each indirect container reached gets object number 0 and
                        // is marked dirty.
                        if (current.Type == PdfCosObjectType.Cos && detachObjects)
                        {
                            (current as PdfCosDictionaryContainer).ParsedObjectNumber = 0;
                            (current as PdfCosDictionaryContainer).IsDirty = true;
                        }

                        PdfCosDictionary dictionary = current as PdfCosDictionary;
                        string[] keys = dictionary.Keys;
                        for (int i = 0; i < keys.Length; i++)
                        {
                            PdfCosObject value = dictionary[keys[i]];
                            PdfCosObjectType valueType = value.Type;
                            if (valueType == PdfCosObjectType.IndirectReference)
                            {
                                value = this.ResolveReference(value as PdfCosIndirectReference, this.securityHandler);
                                if (value != null)
                                {
                                    PdfCosObject original = dictionary[keys[i]];
                                    valueType = value.Type;
                                    dictionary[keys[i]] = value;
                                    // A resolved Page or Pages container is put back as its
                                    // reference and is not descended into, which keeps the walk
                                    // out of the page tree.
                                    if (value.Type == PdfCosObjectType.Cos)
                                    {
                                        valueType = PdfCosObjectType.Dictionary;
                                        string type = (value as PdfCosDictionary).GetKeyValueAsString("/Type", string.Empty);
                                        if (type == "/Page" || type == "/Pages")
                                        {
                                            valueType = PdfCosObjectType.IndirectReference;
                                            dictionary[keys[i]] = original;
                                        }
                                    }
                                }
                            }

                            if (valueType == PdfCosObjectType.Array || valueType == PdfCosObjectType.Dictionary)
                            {
                                stack.Push(value);
                            }
                        }

                        // Clearing the flag after substitution means that resolving references
                        // alone does not mark the container as changed.
                        dictionary.IsDirty = false;
                        break;
                    case PdfCosObjectType.Array:
                        PdfCosArray array = current as PdfCosArray;
                        for (int i = 0; i < array.Length; i++)
                        {
                            PdfCosObject value = array[i];
                            PdfCosObjectType valueType = value.Type;
                            if (valueType == PdfCosObjectType.IndirectReference)
                            {
                                value = this.ResolveReference(value as PdfCosIndirectReference, this.securityHandler);
                                if (value != null)
                                {
                                    if (value.Type == PdfCosObjectType.Cos)
                                    {
                                        // In arrays only /Page objects are kept as references; a
                                        // /Pages node found in an array is substituted and walked.
                                        if ((value as PdfCosDictionary).GetKeyValueAsString("/Type", string.Empty) != "/Page")
                                        {
                                            array[i] = value;
                                            valueType = PdfCosObjectType.Dictionary;
                                        }
                                    }
                                    else
                                    {
                                        valueType = value.Type;
                                        array[i] = value;
                                    }
                                }
                            }

                            if (valueType == PdfCosObjectType.Array || valueType == PdfCosObjectType.Dictionary)
                            {
                                stack.Push(value);
                            }
                        }

                        array.IsDirty = false;
                        break;
                }
            }
        }

        /// <summary>
        /// Rebuilds the objects map and trailers by scanning the file for objects.
        /// </summary>
        internal bool Rebuild(long position)
        {
            this.stream.Position = position;
            long startPosition = this.stream.Position;
            // Reads 1 KiB ahead to find the header and then returns to the start position, so the
            // token scan does not begin at this point.
            this.stream.Read(this.buffer, 0, 1024);
            this.stream.Position = startPosition;

            byte[] headerSignature = new byte[] { 37, 80, 68, 70, 45 };
            int headerIndex = PdfSyntax.IndexOf(this.buffer, 0, headerSignature);
            if (headerIndex >= 0)
            {
                // Skips the signature and the three version characters, eight bytes in all, so the
                // version digits are not read as object numbers.
                this.stream.Position = startPosition + headerIndex + 8;
            }

            PdfCosObject encrypt = null;
            PdfCosObject id = null;
            PdfCosObject root = null;
            PdfCosObject info = null;
            PdfCosObject prev = null;
            long tokenPosition = 0;
            long previousNumber = 0;
            long maxObjectNumber = 0;
            long lastNumber = 0;
            long previousNumberPosition = 0;
            long lastNumberPosition = 0;
            List<long[]> entries = new List<long[]>();
            int read = 0;
            PdfTokenType tokenType;

            do
            {
                tokenPosition = this.stream.Position;
                read = this.parser.Tokenizer.NextToken(this.buffer, out tokenType);
                // The last two numbers and their positions are kept, so that a keywordsCount token
                // can take them as the object number and generation of the object header.
                if (tokenType == 0)
                {
                    previousNumberPosition = lastNumberPosition;
                    previousNumber = lastNumber;
                    lastNumberPosition = tokenPosition;
                    lastNumber = (int)PdfStringHelper.ParseNumber(this.buffer, 0, read);
                }

                if (tokenType == PdfTokenType.keywordsCount)
                {
                    // Each entry holds the object number, generation and the byte offset of the
                    // object number. For "12 0 obj" at offset 840 this gives {12, 0, 840}.
                    entries.Add(new long[] { previousNumber, lastNumber, previousNumberPosition });
                    if (previousNumber > maxObjectNumber)
                    {
                        maxObjectNumber = previousNumber;
                    }

                    // The object body is read and any stream data skipped; for XRef streams,
                    // /Encrypt and /ID are already updated through the ref parameters.
                    PdfCosDictionary objectDictionary = this.ReadObjectDictionary(ref encrypt, ref id);
                    if (objectDictionary != null)
                    {
                        string type = objectDictionary.GetKeyValueAsString(PdfNames.Type, string.Empty);
                        if (type == "/XRef")
                        {
                            if (objectDictionary[PdfNames.Encrypt] != null)
                            {
                                encrypt = objectDictionary[PdfNames.Encrypt];
                            }

                            if (objectDictionary[PdfNames.ID] != null)
                            {
                                id = objectDictionary[PdfNames.ID];
                            }

                            if (objectDictionary[PdfNames.Root] != null)
                            {
                                root = objectDictionary[PdfNames.Root];
                            }

                            if (objectDictionary[PdfNames.Info] != null)
                            {
                                info = objectDictionary[PdfNames.Info];
                            }

                            if (objectDictionary[PdfNames.Prev] != null)
                            {
                                prev = objectDictionary[PdfNames.Prev];
                            }

                            // Each synthesized trailer carries forward the newest Root, Encrypt,
                            // Info, Prev and ID seen so far, with /Size one past the highest
                            // object number found so far.
                            PdfCosStream trailerStream = new PdfCosStream();
                            trailerStream[PdfNames.Size] = new PdfCosNumber(maxObjectNumber + 1);
                            trailerStream[PdfNames.Root] = root;
                            trailerStream[PdfNames.Encrypt] = encrypt;
                            trailerStream[PdfNames.Info] = info;
                            trailerStream[PdfNames.Prev] = prev;
                            trailerStream[PdfNames.ID] = id;
                            // Inserting at the front makes the last trailer in the file
                            // trailerStreams[0], the one the catalog and security methods read.
                            this.trailerStreams.Insert(0, trailerStream);
                        }
                    }
                }

                if (tokenType == PdfTokenType.nextOutput)
                {
                    PdfCosDictionary trailerDictionary = this.parser.ParseDictionary(this.buffer, 0, 0);
                    if (trailerDictionary[PdfNames.Encrypt] != null)
                    {
                        encrypt = trailerDictionary[PdfNames.Encrypt];
                    }

                    if (trailerDictionary[PdfNames.ID] != null)
                    {
                        id = trailerDictionary[PdfNames.ID];
                    }

                    if (trailerDictionary[PdfNames.Root] != null)
                    {
                        root = trailerDictionary[PdfNames.Root];
                    }

                    if (trailerDictionary[PdfNames.Info] != null)
                    {
                        info = trailerDictionary[PdfNames.Info];
                    }

                    if (trailerDictionary[PdfNames.Prev] != null)
                    {
                        prev = trailerDictionary[PdfNames.Prev];
                    }

                    PdfCosStream trailerStream = new PdfCosStream();
                    trailerStream[PdfNames.Size] = new PdfCosNumber(maxObjectNumber + 1);
                    trailerStream[PdfNames.Root] = root;
                    trailerStream[PdfNames.Encrypt] = encrypt;
                    trailerStream[PdfNames.Info] = info;
                    trailerStream[PdfNames.Prev] = prev;
                    trailerStream[PdfNames.ID] = id;
                    this.trailerStreams.Insert(0, trailerStream);
                }

                // One more byte is consumed after a valuesPosition token before scanning on.
                if (tokenType == PdfTokenType.valuesPosition)
                {
                    this.stream.ReadByte();
                }
            }
            while (tokenType != PdfTokenType.valuesList);

            // Data with no trailer at all (not a PDF) gets an empty one, whose missing Root the
            // catalog loader reports.
            if (this.trailerStreams.Count == 0)
            {
                this.trailerStreams.Add(new PdfCosStream());
            }

            // The array is sized from the highest object number seen. Entries are applied in file
            // order, so a later object with the same number replaces an earlier one.
            this.EnsureObjectCount(maxObjectNumber + 1);
            for (int i = 0; i < entries.Count; i++)
            {
                long[] entry = entries[i];
                this.objects[entry[0]] = new CrossReferenceEntry(entry[2], (int)entry[1], 'n');
            }

            // Slot 0 is always reset to a free entry, whatever the scan found for object 0.
            this.objects[0] = new CrossReferenceEntry(0, 65536, 'f');
            return true;
        }

        /// <summary>
        /// Reads the body of an object and skips its stream data.
        /// </summary>
        private PdfCosDictionary ReadObjectDictionary(ref PdfCosObject encrypt, ref PdfCosObject id)
        {
            PdfTokenType tokenType;
            long length = 0;
            long streamStart = 0;
            PdfCosDictionary dictionary = null;

            this.parser.Tokenizer.NextToken(this.buffer, out tokenType);
            // Only objects whose body starts with a dictionary are returned; other bodies give
            // null, but their tokens are still skipped.
            if (tokenType == PdfTokenType.nextOutput)
            {
                dictionary = this.parser.ParseDictionary(this.buffer, 0, 0);
                if (dictionary == null)
                {
                    throw new PdfInvalidDataException("Cannot parse dictionary.");
                }

                string type = dictionary.GetKeyValueAsString("/Type", string.Empty);
                if (type == "/XRef")
                {
                    if (dictionary[PdfNames.Encrypt] != null)
                    {
                        encrypt = dictionary[PdfNames.Encrypt];
                    }

                    if (dictionary[PdfNames.ID] != null)
                    {
                        id = dictionary[PdfNames.ID];
                    }
                }

                // A direct /Length lets the code jump over the data. An indirect /Length is
                // counted as 1 so that the check below fails and the byte scan takes over.
                length = dictionary.GetKeyValueAsInteger("/Length", 0);
                if (length == 0 && dictionary[PdfNames.Length] is PdfCosIndirectReference)
                {
                    length++;
                }
            }

            // Tokens are consumed until stream data starts or the object or input ends.
            while (tokenType != PdfTokenType.activeQuery && tokenType != PdfTokenType.valuesHandle && tokenType != PdfTokenType.valuesPosition && tokenType != PdfTokenType.valuesList)
            {
                this.parser.Tokenizer.NextToken(this.buffer, out tokenType);
            }

            if (tokenType == PdfTokenType.activeQuery)
            {
                // After the stream keyword comes either CR LF or a single end-of-line byte, and
                // only that is skipped before the data starts.
                int nextByte = this.stream.ReadByte();
                if (nextByte == 13)
                {
                    nextByte = this.stream.Peek();
                    if (nextByte == 10)
                    {
                        this.stream.ReadByte();
                    }
                }

                streamStart = this.stream.Position;
                if (length > 0)
                {
                    this.stream.Position = streamStart + length;
                    this.parser.Tokenizer.NextToken(this.buffer, out tokenType);
                    // If the token after the jump is not the expected end token, the length is
                    // taken to be wrong and the data is scanned instead.
                    if (tokenType != PdfTokenType.handlerLength)
                    {
                        this.stream.Position = streamStart;

                        // "endstream" and "endobj"
                        byte[] endStreamToken = new byte[] { 101, 110, 100, 115, 116, 114, 101, 97, 109 };
                        byte[] endObjectToken = new byte[] { 101, 110, 100, 111, 98, 106 };
                        // The window is six bytes, so matching compares the first six bytes of
                        // "endstream" and all of "endobj". It slides one byte at a time until one
                        // matches or the input ends.
                        int size = endObjectToken.Length;
                        this.stream.Read(this.buffer, 0, size);
                        while (!PdfSyntax.BytesEqual(this.buffer, 0, endStreamToken, 0, size) && !PdfSyntax.BytesEqual(this.buffer, 0, endObjectToken, 0, size))
                        {
                            nextByte = this.stream.ReadByte();
                            if (nextByte == -1)
                            {
                                break;
                            }

                            for (int i = 0; i < size - 1; i++)
                            {
                                this.buffer[i] = this.buffer[i + 1];
                            }

                            this.buffer[size - 1] = (byte)nextByte;
                        }
                    }
                }
            }

            return dictionary;
        }

        /// <summary>
        /// Creates the catalog from the root entry of the first trailer.
        /// </summary>
        internal void CreateCatalog()
        {
            PdfCosDictionary trailerDictionary = this.trailerStreams[0];
            PdfCosIndirectReference rootReference = trailerDictionary[PdfNames.Root] as PdfCosIndirectReference;
            if (rootReference != null)
            {
                // Builds the catalog from the root entry's cached object, so the root object must
                // have been loaded into its entry before this runs.
                CrossReferenceEntry entry = this.objects[rootReference.RefValue];
                this.catalog = new PdfCatalog(entry.ObjectEncryptionKey as PdfCosDictionary);
            }
        }
        #endregion
    }
}
