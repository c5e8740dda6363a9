/*
 * Opens a PDF from a stream through PdfAdvFileReader, which first tries a normal load and, if that
 * fails, rebuilds the structure from the stream's starting position; the security handler,
 * catalog, document information and pages are then loaded from it. The extraction methods read
 * pages, optional content, outlines, named destinations, attachments and JavaScript from that
 * reader. Destinations that point at a page object by indirect reference are rewritten into
 * page-number destinations. The write methods serialize the catalog's object graph as a full file,
 * with either a classic xref table or object streams plus an xref stream, or as an incremental
 * update appended after existing data. The catalog, info dictionary, encryption dictionary and
 * previous xref position are shared state, set when the file is opened or built and read by every
 * write path; offsets recorded while objects are written must exist before the xref and trailer
 * steps run.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Security;
using Mivoza.Pdf.Destinations;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core
{
	public class PdfFile
	{
		/// <summary>
		/// Seeds the SaveContext instances created by WriteObjects and CompressCosObject.
		/// </summary>
		private Random mRandom;
		/// <summary>
		/// Stays 0 unless the feature-selecting constructor sets it; a negative value makes
		/// incremental saves emit a cross-reference stream instead of a table, and its absolute
		/// value becomes /Prev.
		/// </summary>
		private Int64 mPreviousXrefPosition;
		private PdfCatalog mCatalog;
		private PdfCosDictionaryContainer mDocumentInformation;
		/// <summary>
		/// Built from the security handler at write time and saved unencrypted; WriteTrailer adds
		/// it as /Encrypt when set.
		/// </summary>
		private PdfCosDictionaryContainer mEncryptionDictionary;
		private PdfSecurityHandler mSecurityHandler;
		/// <summary>
		/// Parsed file structure; it is null for documents built with the parameterless
		/// constructor, so members that read it need an opened file.
		/// </summary>
		private PdfAdvFileReader mPdfStructure;

		public PdfFile(Stream stream)
			: this(stream, null)
		{
		}

		public PdfFile(Stream stream, string password)
		{
			// Only the basic load runs here; unlike InitializeFile, there is no page tree load,
			// bulk decryption or full reference resolution, and mPreviousXrefPosition stays 0.
			GeneratePdfFromStream(stream, password);

			mCatalog = mPdfStructure.Catalog;
			mDocumentInformation = mPdfStructure.DocumentInformation;
			mSecurityHandler = mPdfStructure.SecurityHandler;
			mRandom = GeneratePseudoRandomNumberGenerator();
		}

		internal PdfFile()
		{
			// Builds an empty document: a catalog with version name /1.4 and a page tree whose
			// /Count is 0. WriteHeader later turns that name into the header version.
			var pagesDict = new PdfCosDictionaryContainer();

			pagesDict[PdfNames.Type] = PdfNames.Pages;
			pagesDict[PdfNames.Count] = new PdfCosNumber(0);

			mCatalog = new PdfCatalog();

			mCatalog[PdfNames.Type] = PdfNames.Catalog;
			mCatalog[PdfNames.Version] = new PdfCosName("/1.4");
			mCatalog[PdfNames.Pages] = pagesDict;

			mRandom = GeneratePseudoRandomNumberGenerator();
		}

		internal PdfFile(Stream stream, String password, PdfDocumentFeatures extractOptions)
		{
			// With options, only the selected catalog parts are resolved and the start xref
			// position is kept for later incremental saves; without options, the whole file is
			// decrypted and resolved up front.
			if (extractOptions != null)
			{
				mPreviousXrefPosition = InitializeFile(stream, password, extractOptions);
			}
			else
			{
				InitializeFile(stream, password);
			}

			mCatalog = mPdfStructure.Catalog;
			mDocumentInformation = mPdfStructure.DocumentInformation;
			mSecurityHandler = mPdfStructure.SecurityHandler;
			mRandom = GeneratePseudoRandomNumberGenerator();
		}

		public static PdfEncryptionAlgorithm GetPdfFileEncryptionAlgorithm(Stream stream, out int keySize)
		{
			var result = PdfEncryptionAlgorithm.None;
			keySize = 0;

			// The reader moves the stream, so its position is saved here and restored below, and
			// the caller's stream is left where it was.
			var pos = stream.Position;

			var structure = new PdfAdvFileReader(stream);

			var canParse = structure.Load();

			if (!canParse)
				canParse = structure.Rebuild(pos);

			// ValidatePassword runs before SecurityHandler is read below; when both Load and
			// Rebuild fail, it is skipped.
			if (canParse)
				structure.ValidatePassword("", 0);

			stream.Position = pos;

			// A null handler leaves the result None with keySize 0; a handler of an unlisted type
			// yields Unknown and also keeps keySize 0.
			if (structure.SecurityHandler != null)
			{
				// A PdfNoSecurityHandler handler means no encryption, so it is reported as None.
				if (structure.SecurityHandler is PdfNoSecurityHandler)
				{
					result = PdfEncryptionAlgorithm.None;
				}
				else if (structure.SecurityHandler is PdfRc4SecurityHandler)
				{
					result = PdfEncryptionAlgorithm.RC4;
					keySize = (structure.SecurityHandler as PdfRc4SecurityHandler).KeySize;
				}
				else if (structure.SecurityHandler is PdfAesSecurityHandler)
				{
					result = PdfEncryptionAlgorithm.AES;
					keySize = (structure.SecurityHandler as PdfAesSecurityHandler).KeySize;
				}
				else
				{
					result = PdfEncryptionAlgorithm.Unknown;
				}
			}

			return result;
		}

		public static Boolean IsPdfFileEncrypted(Stream stream)
		{
			var keySize = 0;
			// Unknown counts as encrypted here, because any result other than None returns true.
			return !(GetPdfFileEncryptionAlgorithm(stream, out keySize) == PdfEncryptionAlgorithm.None);
		}

		public static Boolean IsPdfFileUserPassword(Stream stream, String password)
		{
			return CheckPdfFilePassword(stream, password, 1);
		}

		public static Boolean IsPdfFileOwnerPassword(Stream stream, String password)
		{
			return CheckPdfFilePassword(stream, password, 2);
		}

		/// <summary>
		/// passwordType is 1 for user passwords and 2 for owner passwords, as the two public
		/// callers pass them. The result is false when the file cannot be parsed, and the stream
		/// position is restored either way.
		/// </summary>
		private static Boolean CheckPdfFilePassword(Stream stream, String password, Int32 passwordType)
		{
			Boolean result = false;

			var pos = stream.Position;

			var structure = new PdfAdvFileReader(stream);

			var canParse = structure.Load();

			if (!canParse)
				canParse = structure.Rebuild(pos);

			if (canParse)
			{
				result = structure.ValidatePassword(password, passwordType);
			}

			stream.Position = pos;

			return result;
		}

		public Int32 GetCosObjectCount()
		{
			return mPdfStructure.Objects.Length;
		}

		/// <summary>
		/// Returns null for a number past the end of the object table or for an empty entry;
		/// otherwise the object is resolved with generation 0 through the security handler.
		/// </summary>
		public PdfCosObject GetCosObjectByNumber(UInt32 objectNumber)
		{
			PdfCosObject result = null;

			if (objectNumber < mPdfStructure.Objects.Length)
			{
				var obj = mPdfStructure.Objects[objectNumber];

				if (obj != null)
				{
					// The entry's ObjectEncryptionKey slot holds the resolved object, so a
					// repeated call for the same number skips ResolveReference.
					if (obj.ObjectEncryptionKey != null)
					{
						result = obj.ObjectEncryptionKey;
					}
					else
					{
						var reference = new PdfCosIndirectReference((Int32)objectNumber, 0);
						result = mPdfStructure.ResolveReference(reference, mSecurityHandler);

						obj.ObjectEncryptionKey = result;
					}
				}
			}

			return result;
		}

		public PdfDocumentInformation ExtractDocumentInformation()
		{
			PdfDocumentInformation documentInformation = null;

			if (mDocumentInformation != null)
			{
				documentInformation = new PdfDocumentInformation(mDocumentInformation);
			}

			return documentInformation;
		}

		public PdfPageContent ExtractPageContent(Int32 pageNumber)
		{
			return ExtractPageContent(pageNumber, null);
		}

		/// <summary>
		/// clipRectangle is given in visual coordinates (left, top, width, height). Its two corners
		/// are mapped into page space using the crop box, or the media box when there is none, and
		/// the page's /Rotate value, which defaults to 0. The resulting rectangle replaces /CropBox
		/// in the flattened page dictionary before the content object is built.
		/// </summary>
		public PdfPageContent ExtractPageContent(Int32 pageNumber, PdfVisualRectangle clipRectangle)
		{
			var page = mPdfStructure.GetFlattenedPageDictionary(pageNumber);

			if (clipRectangle != null)
			{
				var cropbox = page[PdfNames.CropBox] as PdfCosArray;

				if (cropbox == null)
				{
					cropbox = page[PdfNames.MediaBox] as PdfCosArray;
				}

				var l = cropbox.GetElementAsNumber(0);
				var b = cropbox.GetElementAsNumber(1);
				var r = cropbox.GetElementAsNumber(2);
				var t = cropbox.GetElementAsNumber(3);

				var rotate = page.GetKeyValueAsInteger(PdfNames.Rotate, 0);

				var p1 = PageHelper.VisualToPage(new PdfPoint(clipRectangle.Left, clipRectangle.Top), l, b, r, t, rotate);
				// The second corner is left + width and top + height, so a rectangle at (10, 20)
				// of size 100 by 50 maps the visual points (10, 20) and (110, 70).
				var p2 = PageHelper.VisualToPage(new PdfPoint(clipRectangle.Left + clipRectangle.Width, clipRectangle.Top + clipRectangle.Height), l, b, r, t, rotate);

				var rect = new PdfStandardRectangle(p1.X, p1.Y, p2.X, p2.Y);

				page[PdfNames.CropBox] = rect.CosArray;
			}

			var pageContent = new PdfPageContent(page);

			return pageContent;
		}

		/// <summary>
		/// Collects the /Name of each entry in the page's /Resources /Properties that has /Type
		/// /OCG; a missing name is added as an empty string.
		/// </summary>
		public String[] ExtractPageOptionalContentGroupNames(Int32 pageNumber)
		{
			var page = mPdfStructure.GetPageDictionary(pageNumber, true, false);

			var ocgNames = new List<string>();

			var resourcesDictionary = page[PdfNames.Resources] as PdfCosDictionary;

			if (resourcesDictionary != null)
			{
				var propertiesDictionary = resourcesDictionary[PdfNames.Properties] as PdfCosDictionary;

				if (propertiesDictionary != null)
				{
					var propertiesDictionaryKeys = propertiesDictionary.Keys;

					foreach (var propertiesDictionaryKey in propertiesDictionaryKeys)
					{
						var ocgDictionary = propertiesDictionary[propertiesDictionaryKey] as PdfCosDictionary;

						if (ocgDictionary != null)
						{
							var ocgType = ocgDictionary.GetKeyValueAsString(PdfNames.Type, "");

							if (ocgType == "/OCG")
							{
								var ocgName = ocgDictionary.GetKeyValueAsString(PdfNames.Name, "");
								ocgNames.Add(ocgName);
							}
						}
					}
				}
			}

			// No matching groups gives null, not an empty array.
			if (ocgNames.Count > 0)
			{
				return ocgNames.ToArray();
			}

			return null;
		}

		/// <summary>
		/// Filters the page content down to the named optional content group and wraps the result
		/// in a page-like dictionary that carries the filtered content, the parser's resources and
		/// the original box and rotation entries. Returns null when the page has no content streams
		/// or the filter produced no output.
		/// </summary>
		public PdfPageOptionalContent ExtractPageOptionalContentGroup(Int32 pageNumber, String ocgName)
		{
			PdfPageOptionalContent result = null;

			var page = mPdfStructure.GetFlattenedPageDictionary(pageNumber);

			var contents = page[PdfNames.Contents] as PdfCosArray;

			// /Contents may be a single stream instead of an array; it is wrapped in a one-element
			// array so both forms share the loop below.
			if (contents == null)
			{
				var contentStream = page[PdfNames.Contents] as PdfCosStream;
				if (contentStream != null)
				{
					contents = new PdfCosArray();
					contents.Add(contentStream);
				}
			}

			if (contents != null)
			{
				var filteringParser = new OptionalContentExtractor();

				filteringParser.JoinDirectory = ocgName;
				filteringParser.Context = page;

				for (var i = 0; i < contents.Length; i++)
				{
					var stream = contents[i] as PdfCosStream;
					if (stream != null)
					{
						// Parsing reads the decoded data, and the underlying stream's position is
						// restored afterwards so other readers of this stream object find it
						// unchanged.
						var pos = stream.InternalStream.Position;

						filteringParser.ParseContent(stream.DecodedStream, false, false);

						stream.InternalStream.Position = pos;
					}
				}

				filteringParser.HandleEndParsing();

				if (filteringParser.OpenNode.Length > 0)
				{
					// The parser's output is rewound before being Flate-encoded into the new
					// content stream.
					filteringParser.OpenNode.Position = 0;

					var stream = new PdfCosStream();
					stream.InternalStream = StreamFilters.FlateEncode(filteringParser.OpenNode);
					stream[PdfNames.Filter] = PdfNames.FlateDecode;

					var dict = new PdfCosDictionary();
					dict[PdfNames.Contents] = stream;
					dict[PdfNames.Resources] = filteringParser.CopyView;
					dict[PdfNames.MediaBox] = page[PdfNames.MediaBox];
					dict[PdfNames.CropBox] = page[PdfNames.CropBox];
					dict[PdfNames.Rotate] = page[PdfNames.Rotate];

					result = new PdfPageOptionalContent(dict);
				}
			}

			return result;
		}

		/// <summary>
		/// Both bounds are inclusive, so pages 2 through 4 give three entries; fromPage greater
		/// than toPage gives an empty array.
		/// </summary>
		public PdfPageContent[] ExtractPageContent(Int32 fromPage, Int32 toPage)
		{
			var contents = new List<PdfPageContent>();

			for (var i = fromPage; i <= toPage; i++)
			{
				var content = ExtractPageContent(i);
				contents.Add(content);
			}

			return contents.ToArray();
		}

		public PdfPage ExtractPage(Int32 pageNumber)
		{
			return ExtractPage(pageNumber, false);
		}

		public PdfPageInfo ExtractPageInfo(Int32 pageNumber)
		{
			var page = mPdfStructure.GetPageDictionary(pageNumber, false, false);

			var pageInfo = new PdfPageInfo(page);

			return pageInfo;
		}

		/// <summary>
		/// The page dictionary is wrapped, LoadPane runs, link destinations are converted to page
		/// numbers, and then PrintToolbar and ReduceClient run with the document's optional content
		/// properties, in that order.
		/// </summary>
		internal PdfPage ExtractPage(Int32 pageNumber, Boolean extractPageForLater)
		{
			var page = mPdfStructure.GetPageDictionary(pageNumber, true, extractPageForLater);

			var pdfPage = new PdfPage(page as PdfCosDictionaryContainer, true, true, true);

			pdfPage.LoadPane();

			FixPageAnnotations(pdfPage);
			pdfPage.PrintToolbar();
			pdfPage.ReduceClient(mPdfStructure.OptionalContentProperties);

			return pdfPage;
		}

		/// <summary>
		/// For each link annotation, a direct destination whose first array element is an indirect
		/// page reference has that element replaced by the page index, and is swapped for a
		/// page-number destination. References that GetPageIndex cannot match (negative result) are
		/// left unchanged.
		/// </summary>
		private void FixPageAnnotations(PdfPage pdfPage)
		{
			for (var c = 0; c < pdfPage.Annotations.Count; c++)
			{
				if (pdfPage.Annotations[c].Type == PdfAnnotationType.Link)
				{
					var linkAnnotation = pdfPage.Annotations[c] as PdfLinkAnnotation;

					// The action's destination is examined only when the annotation's own
					// destination is not a direct page destination.
					var pageDirectDest = linkAnnotation.Destination as PdfPageDirectDestination;
					if (pageDirectDest != null)
					{
						var reference = pageDirectDest.DestinationArray[0] as PdfCosIndirectReference;
						if (reference != null)
						{
							var pageNumber = mPdfStructure.GetPageIndex(reference.RefValue);

							if (pageNumber >= 0)
							{
								// The destination array is changed in place before the new
								// destination is built from it.
								pageDirectDest.DestinationArray[0] = new PdfCosNumber(pageNumber);
								var dest = new PdfPageNumberDestination(pageDirectDest.DestinationArray);
								linkAnnotation.Destination = dest;
								pageDirectDest = null;
							}
						}
					}
					else
					{
						var goToAction = linkAnnotation.Action as PdfGoToAction;

						if (goToAction != null)
						{
							pageDirectDest = goToAction.Destination as PdfPageDirectDestination;

							if (pageDirectDest != null)
							{
								var reference = pageDirectDest.DestinationArray[0] as PdfCosIndirectReference;

								if (reference != null)
								{
									var pageNumber = mPdfStructure.GetPageIndex(reference.RefValue);

									if (pageNumber >= 0)
									{
										pageDirectDest.DestinationArray[0] = new PdfCosNumber(pageNumber);
										var dest = new PdfPageNumberDestination(pageDirectDest.DestinationArray);
										goToAction.Destination = dest;
										pageDirectDest = null;
									}
								}
							}
						}
					}
				}
			}
		}

		public PdfJavaScriptBlockCollection ExtractJavaScriptFragments()
		{
			mPdfStructure.LoadJavaScript();

			var javaScriptFragments = new PdfJavaScriptBlockCollection(mCatalog);

			return javaScriptFragments;
		}

		public PdfNamedDestinationCollection ExtractNamedDestinations()
		{
			return ExtractNamedDestinations(false);
		}

		/// <summary>
		/// Loads the /Dests data before the collection wraps the catalog, then applies the same
		/// page-reference rewrite as the link annotations.
		/// </summary>
		public PdfNamedDestinationCollection ExtractNamedDestinations(Boolean enableFastLookup)
		{
			mPdfStructure.LoadDestinations();

			var namedDests = new PdfNamedDestinationCollection(mCatalog, enableFastLookup);

			for (var i = 0; i < namedDests.Count; i++)
			{
				var pageDirectDest = namedDests[i].Destination as PdfPageDirectDestination;
				if (pageDirectDest != null)
				{
					var reference = pageDirectDest.DestinationArray[0] as PdfCosIndirectReference;
					if (reference != null)
					{
						var pageNumber = mPdfStructure.GetPageIndex(reference.RefValue);

						if (pageNumber >= 0)
						{
							pageDirectDest.DestinationArray[0] = new PdfCosNumber(pageNumber);
							var dest = new PdfPageNumberDestination(pageDirectDest.DestinationArray);
							namedDests[i].Destination = dest;
							pageDirectDest = null;
						}
					}
				}
			}

			return namedDests;
		}

		public PdfDocumentFileAttachmentCollection ExtractFileAttachments()
		{
			mPdfStructure.LoadEmbeddedFiles();

			var fileAttachments = new PdfDocumentFileAttachmentCollection(mCatalog);

			return fileAttachments;
		}

		/// <summary>
		/// A temporary PdfFixedDocument owns the outline collection while it is filled; its
		/// Document link is then cleared so the returned collection stands alone. With no outlines,
		/// the result is an empty collection.
		/// </summary>
		public PdfOutlineItemCollection ExtractOutlines()
		{
			var doc = new PdfFixedDocument();
			var pdfOutlines = mPdfStructure.LoadOutlines();
			PdfCosDictionary pdfOutlinesFirst;
			if (pdfOutlines != null)
			{
				pdfOutlinesFirst = pdfOutlines[PdfNames.First] as PdfCosDictionary;
				buildOutline(pdfOutlinesFirst, doc.Outline);
			}
			var result = doc.Outline;
			result.Document = null;

			doc = null;

			return result;
		}

		/// <summary>
		/// Sibling items are followed iteratively through /Next, and child items recursively
		/// through /First, so the output keeps the outline's tree shape. /Next is read before the
		/// item is wrapped and its children are processed.
		/// </summary>
		void buildOutline(PdfCosDictionary cosOutline, PdfOutlineItemCollection outline)
		{
			while (cosOutline != null)
			{
				var nextCosOutline = cosOutline[PdfNames.Next] as PdfCosDictionary;
				var currentOutline = new PdfOutlineItem(cosOutline);

				outline.Add(currentOutline);

				var pageDirectDest = currentOutline.Destination as PdfPageDirectDestination;
				if (pageDirectDest != null)
				{
					var reference = pageDirectDest.DestinationArray[0] as PdfCosIndirectReference;
					if (reference != null)
					{
						var pageNumber = mPdfStructure.GetPageIndex(reference.RefValue);

						if (pageNumber >= 0)
						{
							pageDirectDest.DestinationArray[0] = new PdfCosNumber(pageNumber);
							var dest = new PdfPageNumberDestination(pageDirectDest.DestinationArray);
							currentOutline.Destination = dest;
							pageDirectDest = null;
						}
					}
				}
				else
				{
					// As with link annotations, a GoTo action is examined only when the item's own
					// destination is not a direct page destination.
					var goToAction = currentOutline.Action as PdfGoToAction;
					if (goToAction != null)
					{
						pageDirectDest = goToAction.Destination as PdfPageDirectDestination;
						if (pageDirectDest != null)
						{
							var reference = pageDirectDest.DestinationArray[0] as PdfCosIndirectReference;
							if (reference != null)
							{
								var pageNumber = mPdfStructure.GetPageIndex(reference.RefValue);

								if (pageNumber >= 0)
								{
									pageDirectDest.DestinationArray[0] = new PdfCosNumber(pageNumber);
									var dest = new PdfPageNumberDestination(pageDirectDest.DestinationArray);
									goToAction.Destination = dest;
									pageDirectDest = null;
								}
							}
						}
					}
				}

				var firstCosOutline = cosOutline[PdfNames.First] as PdfCosDictionary;
				buildOutline(firstCosOutline, currentOutline.Items);

				cosOutline = nextCosOutline;
			}

		}

		internal PdfCatalog TrailerDictionary
		{
			get { return mCatalog; }
		}

		internal PdfCosDictionaryContainer DocumentInformationDictionary
		{
			get { return mDocumentInformation; }
			set { mDocumentInformation = value; }
		}

		internal PdfCosDictionaryContainer TrailerEncryptionDictionary
		{
			get { return mEncryptionDictionary; }
			set { mEncryptionDictionary = value; }
		}

		public PdfSecurityHandler SecurityHandler
		{
			get { return mSecurityHandler; }
		}

		internal PdfAdvFileReader PdfStructure
		{
			get { return mPdfStructure; }
			set { mPdfStructure = value; }
		}

		public Int32 PageCount
		{
			get { return mPdfStructure.PageCount; }
		}

		/// <summary>
		/// Multiplies the current tick count by every nonzero byte of a new GUID; skipping zeros
		/// stops the product from collapsing to 0. The multiplication wraps on overflow because
		/// arithmetic is unchecked by default. The low and high 32-bit halves are then added to
		/// form the seed: k = 0x0000000100000002 gives 2 + 1 = 3.
		/// </summary>
		private Random GeneratePseudoRandomNumberGenerator()
		{
			var b = Guid.NewGuid().ToByteArray();
			var k = DateTime.Now.Ticks;

			for (var i = 0; i < b.Length; i++)
			{
				if (b[i] != 0)
				{
					k *= b[i];
				}
			}

			var seed = (Int32)k;
			var h = (Int32)((k >> 32) & 0xFFFFFFFF);

			var result = new Random(seed + h);

			return result;
		}

		/// <summary>
		/// Performs the full load: page tree, decryption of all objects and resolution of all
		/// references, after the basic load.
		/// </summary>
		private void InitializeFile(Stream stream, String password)
		{
			GeneratePdfFromStream(stream, password);

			mPdfStructure.LoadPageTree();
			mPdfStructure.DecryptAll();
			mPdfStructure.ResolveAllReferences();
		}

		private void GeneratePdfFromStream(Stream stream, String password)
		{
			var pos = stream.Position;

			mPdfStructure = new PdfAdvFileReader(stream);

			var canParse = mPdfStructure.Load();

			// Rebuild is given the stream position recorded before loading, which is the file's
			// starting point in the stream.
			if (!canParse)
				canParse = mPdfStructure.Rebuild(pos);

			if (canParse)
			{
				mPdfStructure.InitSecurityHandler(password);
				mPdfStructure.LoadCatalog();
				mPdfStructure.LoadDocumentInformation();
				mPdfStructure.ResolveOptionalContentProperties();
				mPdfStructure.LoadPages();
				mPdfStructure.FixPageKids();
			}
		}

		/// <summary>
		/// Loads only the catalog entries chosen in extractOptions and returns the start xref
		/// position. That position is negated when ProcessStub is set, and the sign then decides
		/// how later incremental saves write their cross-reference data.
		/// </summary>
		private Int64 InitializeFile(Stream stream, String password, PdfDocumentFeatures extractOptions)
		{
			var pos = stream.Position;

			mPdfStructure = new PdfAdvFileReader(stream);

			Int64 previousXrefPosition = 0;

			var canParse = mPdfStructure.Load();

			if (!canParse)
				canParse = mPdfStructure.Rebuild(pos);

			if (canParse)
			{
				previousXrefPosition = mPdfStructure.StartXrefPosition;
				if (mPdfStructure.ProcessStub)
				{
					previousXrefPosition = -previousXrefPosition;
				}

				mPdfStructure.InitSecurityHandler(password);
				mPdfStructure.LoadCatalog();
				mPdfStructure.LoadDocumentInformation();

				if (extractOptions.EnablePages)
				{
					mPdfStructure.LoadPages();
					mPdfStructure.LoadPageTree();
				}

				var catalogKeys = mPdfStructure.Catalog.Keys;

				// Catalog keys not named in this switch are always resolved. The /Names key
				// resolves only the subtrees whose flags are set; /JavaScripts, /EmbeddedFiles,
				// /Dests and /Threads are each looked up by name.
				foreach (var key in catalogKeys)
				{
					switch (key)
					{
						case "/Pages":
							if (extractOptions.EnablePages)
							{
								mPdfStructure.ResolveCatalogEntry(key);
							}
							break;
						case "/Outlines":
							if (extractOptions.EnableDocumentOutline)
							{
								mPdfStructure.ResolveCatalogEntry("/Outlines");
							}
							break;
						case "/AcroForm":
							if (extractOptions.EnableDocumentFormFields)
							{
								mPdfStructure.ResolveCatalogEntry("/AcroForm");
							}
							break;
						case "/Names":
							if (extractOptions.EnableDocumentJavaScriptFragments)
							{
								mPdfStructure.ResolveCatalogEntry("/JavaScripts");
							}
							if (extractOptions.EnableDocumentFileAttachments)
							{
								mPdfStructure.ResolveCatalogEntry("/EmbeddedFiles");
							}
							if (extractOptions.EnableDocumentNamedDestinations)
							{
								mPdfStructure.ResolveCatalogEntry("/Dests");
							}
							if (extractOptions.FormatCondition)
							{
								mPdfStructure.ResolveCatalogEntry("/Threads");
							}
							break;
						case "/StructTreeRoot":
							if (extractOptions.CloseDialog)
							{
								mPdfStructure.ResolveCatalogEntry("/StructTreeRoot");
							}
							break;
						default:
							mPdfStructure.ResolveCatalogEntry(key);
							break;
					}
				}

				if (extractOptions.EnablePages)
				{
					for (var i = 0; i < mPdfStructure.PageCount; i++)
					{
						mPdfStructure.ResolvePage(i, extractOptions.EnablePageAnnotations, extractOptions.EnablePageGraphics);
					}
				}

				// Once loading finishes, IsDirty is reset so the resolution calls above leave the
				// catalog marked as unmodified.
				mPdfStructure.Catalog.IsDirty = false;
			}

			return previousXrefPosition;
		}

		/// <summary>
		/// useXrefStream also turns on object streams in WriteObjects. In that mode no xref table
		/// is written: xrefPosition stays 0, and WriteTrailer records the xref stream's own
		/// position.
		/// </summary>
		internal void WriteDocument(Stream stream, Byte[] documentId, PdfSecurityHandler securityHandler, Boolean useXrefStream)
		{
			WriteHeader(stream);

			var writer = WriteObjects(stream, securityHandler, useXrefStream);

			Int64 xrefPosition = 0;
			if (!useXrefStream)
			{
				xrefPosition = WriteXref(writer);
			}

			WriteTrailer(writer, xrefPosition, 0, documentId, useXrefStream);
		}

		private void WriteHeader(Stream stream)
		{
			// The version is stored as a name; dropping the first character turns /1.4 into 1.4
			// for the header.
			var version = mCatalog.GetKeyValueAsString("/Version", "/1.4");
			version = version.Substring(1);
			PdfSyntaxWriter.WriteHeader(stream, version);
		}

		private SaveContext WriteObjects(Stream stream, PdfSecurityHandler securityHandler, Boolean useObjectStreams)
		{
			// With no handler given, a PdfNoSecurityHandler is used so that objects are written without
			// encryption.
			var activeHandler = securityHandler ?? new PdfNoSecurityHandler();
			// When no handler is given, PdfNoSecurityHandler writes the objects unencrypted.
			var writer = new SaveContext(mRandom.Next(), stream, activeHandler, false);

			// Numbers are handed out in a fixed order, starting at 1: the info dictionary, then
			// the encryption dictionary, then every object reached from the catalog by
			// ResolveAssembly.
			Int64 objectNumber = 1;
			writer.ObjectNumber = objectNumber;

			if (mDocumentInformation != null)
			{
				objectNumber = mDocumentInformation.SetObjectNumber(writer, objectNumber);
			}

			if (securityHandler != null)
			{
				mEncryptionDictionary = securityHandler.CreateEncryptionDictionary();
				objectNumber = mEncryptionDictionary.SetObjectNumber(writer, objectNumber);
			}

			var objects = mCatalog.ResolveAssembly();
			foreach (var kvp in objects)
			{
				objectNumber = kvp.Key.AssignObjectNumber(writer, objectNumber);
			}

			// One offset slot per number from writer.ObjectNumber up to the last assigned number,
			// plus slot 0 for the free entry of the xref.
			writer.ObjectOffsets = new Int64[objectNumber - writer.ObjectNumber + 1];

			if (mDocumentInformation != null)
			{
				mDocumentInformation.Save(writer, mDocumentInformation.ObjectNumber);
			}

			// The encryption dictionary is saved with encryption turned off, and the previous
			// handler is put back afterwards for the objects that follow.
			if (mEncryptionDictionary != null)
			{
				activeHandler = writer.SecurityHandler;
				writer.SecurityHandler = new PdfNoSecurityHandler();
				mEncryptionDictionary.Save(writer, mEncryptionDictionary.ObjectNumber);
				writer.SecurityHandler = activeHandler;
			}

			// Stream objects are written directly. All other objects are packed into object
			// streams, which take the numbers after the last assigned one, so the offset table is
			// enlarged to include them.
			if (useObjectStreams)
			{
				var containers = new List<IIndirectObject>();
				var streams = new List<IIndirectObject>();

				foreach (var kvp in objects)
				{
					if (kvp.Key is PdfCosStream)
					{
						streams.Add(kvp.Key);
					}
					else
					{
						containers.Add(kvp.Key);
					}
				}

				var compressedObjectStreams = CompressCosObject(writer, containers, ref objectNumber);

				writer.ResizeObjectOffsets(objectNumber);
				writer.ObjectNumber = objectNumber;

				for (var i = 0; i < streams.Count; i++)
				{
					streams[i].Write(writer, streams[i].Number);
				}

				for (var i = 0; i < compressedObjectStreams.Count; i++)
				{
					compressedObjectStreams[i].Write(writer, compressedObjectStreams[i].Number);
				}
			}
			else
			{
				foreach (var kvp in objects)
				{
					kvp.Key.Write(writer, kvp.Key.Number);
				}
			}

			return writer;
		}

		private Int64 WriteXref(SaveContext writer)
		{
			// The position returned is where the xref keyword starts, which the trailer writes
			// after startxref.
			var streamPosition = writer.DocumentStream.Position;

			// The subsection covers slot 0 through the last slot, and slot 0 is written as the
			// free entry with generation 65535.
			PdfSyntaxWriter.WriteText(writer.DocumentStream, string.Format(CultureInfo.InvariantCulture, "xref\r\n0 {0}\r\n", writer.ObjectOffsets.Length));
			PdfSyntaxWriter.WriteText(writer.DocumentStream, "0000000000 65535 f\r\n");

			for (var i = 1; i < writer.ObjectOffsets.Length; i++)
			{
				//each xref record is 20 bytes long
				PdfSyntaxWriter.WriteText(writer.DocumentStream, string.Format(CultureInfo.InvariantCulture, "{0:0000000000} 00000 n\r\n", writer.ObjectOffsets[i]));
			}

			return streamPosition;
		}

		/// <summary>
		/// The ID is written as 16 uppercase hex byte pairs in angle brackets, used for both array
		/// elements, so documentId needs at least 16 bytes. A classic trailer dictionary is written
		/// only for a table xref whose previous position is not negative; every other case writes a
		/// cross-reference stream that carries the trailer entries itself.
		/// </summary>
		private void WriteTrailer(SaveContext writer, Int64 xrefPosition, Int64 previousXrefPosition, Byte[] documentId, Boolean useXrefStream)
		{
			var id = string.Format(CultureInfo.InvariantCulture,
				"<{0:X02}{1:X02}{2:X02}{3:X02}{4:X02}{5:X02}{6:X02}{7:X02}{8:X02}{9:X02}{10:X02}{11:X02}{12:X02}{13:X02}{14:X02}{15:X02}>",
				documentId[0], documentId[1], documentId[2], documentId[3],
				documentId[4], documentId[5], documentId[6], documentId[7],
				documentId[8], documentId[9], documentId[10], documentId[11],
				documentId[12], documentId[13], documentId[14], documentId[15]);

			var idArray = new PdfCosArray();
			idArray.Add(new RawText(id));
			idArray.Add(new RawText(id));

			if (previousXrefPosition >= 0 && !useXrefStream)
			{
				PdfSyntaxWriter.WriteText(writer.DocumentStream, "trailer\r\n");

				var trailer = new PdfCosDictionary();
				trailer[PdfNames.Size] = new PdfCosNumber(writer.ObjectOffsets.Length);
				trailer[PdfNames.Root] = mCatalog;

				if (mDocumentInformation != null)
				{
					trailer[PdfNames.Info] = mDocumentInformation;
				}

				if (mEncryptionDictionary != null)
				{
					trailer[PdfNames.Encrypt] = mEncryptionDictionary;
				}

				// 0 means no earlier xref, so /Prev is left out; a negative position still gives a
				// positive /Prev through Math.Abs.
				if (previousXrefPosition != 0)
				{
					trailer[PdfNames.Prev] = new PdfCosNumber(Math.Abs(previousXrefPosition));
				}

				trailer[PdfNames.ID] = idArray;
				trailer.Save(writer, 0);
			}
			else
			{
				PdfCosStream xrefStream = null;

				if (useXrefStream)
				{
					// The xref stream is the last object written, so its position becomes the
					// startxref value.
					xrefPosition = writer.DocumentStream.Position;
					xrefStream = CreateXrefStream(writer, xrefPosition);

					if (mEncryptionDictionary != null)
					{
						xrefStream[PdfNames.Encrypt] = mEncryptionDictionary;
					}
				}
				else
				{
					xrefStream = CreateXrefDictionary(writer);
				}

				xrefStream[PdfNames.Root] = mCatalog;
				xrefStream[PdfNames.Size] = new PdfCosNumber(writer.ObjectOffsets.Length);

				if (previousXrefPosition != 0)
				{
					xrefStream[PdfNames.Prev] = new PdfCosNumber(Math.Abs(previousXrefPosition));
				}

				xrefStream[PdfNames.ID] = idArray;

				// The xref stream is saved without encryption. The handler is not restored because
				// nothing after this point is encrypted.
				writer.SecurityHandler = new PdfNoSecurityHandler();
				xrefStream.Save(writer, 0);
			}

			PdfSyntaxWriter.WriteText(writer.DocumentStream, "\r\nstartxref\r\n");
			PdfSyntaxWriter.WriteReals(writer.DocumentStream, new double[] { xrefPosition });
			PdfSyntaxWriter.WriteText(writer.DocumentStream, "\r\n%%EOF\r\n");
		}

		/// <summary>
		/// An objectNumber of 1 means a new file: the header is written and the writer is
		/// non-incremental. Any other value continues numbering in an incremental update. The page
		/// tree is numbered first, and the next free number is kept in writer.ObjectNumber for
		/// CompleteWrite.
		/// </summary>
		internal SaveContext CreateWriter(Stream stream, PdfSecurityHandler securityHandler, Int64 objectNumber)
		{
			var incremental = true;

			if (objectNumber == 1)
			{
				WriteHeader(stream);
				incremental = false;
			}

			if (securityHandler != null)
			{
				mEncryptionDictionary = securityHandler.CreateEncryptionDictionary();
			}

			var random = new Random();
			securityHandler = securityHandler ?? new PdfNoSecurityHandler();

			var writer = new SaveContext(random.Next(), stream, securityHandler, incremental);

			var pages = mCatalog[PdfNames.Pages] as PdfCosDictionaryContainer;
			objectNumber = pages.SetObjectNumber(writer, objectNumber);
			writer.ObjectNumber = objectNumber;

			return writer;
		}

		/// <summary>
		/// Must follow CreateWriter, whose numbering it continues. It numbers and writes the
		/// remaining objects, then the xref and the trailer.
		/// </summary>
		internal void CompleteWrite(SaveContext writer, Byte[] documentId)
		{
			var objectNumber = writer.ObjectNumber;

			if (mDocumentInformation != null)
			{
				objectNumber = mDocumentInformation.SetObjectNumber(writer, objectNumber);
			}

			if (mEncryptionDictionary != null)
			{
				objectNumber = mEncryptionDictionary.SetObjectNumber(writer, objectNumber);
			}

			var objects = mCatalog.ResolveAssembly();
			foreach (var kvp in objects)
			{
				objectNumber = kvp.Key.AssignObjectNumber(writer, objectNumber);
			}

			// The offset table is sized to the last number assigned above.
			writer.ResizeObjectOffsets(objectNumber - 1);

			if (mDocumentInformation != null)
			{
				mDocumentInformation.Save(writer, mDocumentInformation.ObjectNumber);
			}

			if (mEncryptionDictionary != null)
			{
				var activeHandler = writer.SecurityHandler;
				writer.SecurityHandler = new PdfNoSecurityHandler();
				mEncryptionDictionary.Save(writer, mEncryptionDictionary.ObjectNumber);
				writer.SecurityHandler = activeHandler;
			}

			foreach (var kvp in objects)
			{
				kvp.Key.Write(writer, kvp.Key.Number);
			}

			Int64 xrefPosition = 0;

			if (writer.Incremental)
			{
				// When true, WriteIncrementalXref writes nothing; WriteTrailer then takes the
				// negative previous position into its stream branch and builds the xref stream
				// from the recorded offsets.
				xrefPosition = WriteIncrementalXref(writer, mPreviousXrefPosition < 0);
			}
			else
			{
				xrefPosition = WriteXref(writer);
			}

			WriteTrailer(writer, xrefPosition, mPreviousXrefPosition, documentId, false);
		}

		internal void AppendIncrementalUpdate(Stream stream, Byte[] documentId, PdfSecurityHandler securityHandler, Int64 objectNumber)
		{
			// A newline is appended after the existing end of the file so the new objects start on
			// a fresh line.
			stream.Seek(0, SeekOrigin.End);
			stream.WriteByte(10);

			var writer = WriteIncrementalObjects(stream, securityHandler, objectNumber);
			var xrefPosition = WriteIncrementalXref(writer, mPreviousXrefPosition < 0);

			WriteTrailer(writer, xrefPosition, mPreviousXrefPosition, documentId, false);
		}

		private SaveContext WriteIncrementalObjects(Stream stream, PdfSecurityHandler securityHandler, Int64 objectNumber)
		{
			var random = new Random();
			securityHandler = securityHandler ?? new PdfNoSecurityHandler();

			var writer = new SaveContext(random.Next(), stream, securityHandler, true);
			writer.ObjectNumber = objectNumber;

			if (mDocumentInformation != null)
			{
				objectNumber = mDocumentInformation.SetObjectNumber(writer, objectNumber);
			}

			var objects = mCatalog.ResolveAssembly();
			foreach (var kvp in objects)
			{
				objectNumber = kvp.Key.AssignObjectNumber(writer, objectNumber);
			}

			writer.ObjectNumber = objectNumber;

			// When the update uses an xref stream, one extra slot is reserved for the xref stream
			// object that CreateXrefDictionary numbers later.
			if (mPreviousXrefPosition < 0)
			{
				objectNumber++;
			}

			writer.ObjectOffsets = new Int64[objectNumber];

			if (mDocumentInformation != null)
			{
				mDocumentInformation.Save(writer, mDocumentInformation.ObjectNumber);
			}

			foreach (var kvp in objects)
			{
				kvp.Key.Write(writer, kvp.Key.Number);
			}

			return writer;
		}

		/// <summary>
		/// Writes a table that holds only the objects written in this update. Each run of
		/// consecutive nonzero offsets becomes one subsection: offsets [0, 0, 500, 620, 0, 900]
		/// give "2 2" with two entries, then "5 1" with one.
		/// </summary>
		private Int64 WriteIncrementalXref(SaveContext writer, Boolean useXrefStream)
		{
			var streamPosition = writer.DocumentStream.Position;

			if (!useXrefStream)
			{
				PdfSyntaxWriter.WriteText(writer.DocumentStream, "xref\n");

				for (var i = 1; i < writer.ObjectOffsets.Length; i++)
				{
					if (writer.ObjectOffsets[i] != 0)
					{
						var j = 0;
						for (var s = i; s < writer.ObjectOffsets.Length && writer.ObjectOffsets[s] != 0; s++)
						{
							j++;
						}

						PdfSyntaxWriter.WriteText(writer.DocumentStream, string.Format(CultureInfo.InvariantCulture, "{0} {1}\n", i, j));

						for (var t = i; t < i + j; t++)
						{
							PdfSyntaxWriter.WriteText(writer.DocumentStream, string.Format(CultureInfo.InvariantCulture, "{0:0000000000} 00000 n\r\n", writer.ObjectOffsets[t]));
						}

						// Together with the loop's own increment, this skips the run and the zero
						// slot that ended it.
						i += j;
					}
				}

				// A body of no more than the 5 bytes of "xref\n" means no subsection was written,
				// so an empty "0 0" subsection is added.
				if (writer.DocumentStream.Position - streamPosition <= 5)
				{
					PdfSyntaxWriter.WriteText(writer.DocumentStream, "0 0\n");
				}
			}

			return streamPosition;
		}

		/// <summary>
		/// Writes value big-endian across the whole buffer, dropping higher bytes that do not fit:
		/// 0x1234 in three bytes gives 00 12 34.
		/// </summary>
		private static void WriteLongToByteArray(Int64 value, Byte[] buffer)
		{
			Byte b = 0;

			for (var i = 0; i < buffer.Length; i++)
			{
				b = (Byte)(value & 0xFF);
				buffer[buffer.Length - i - 1] = b;
				value >>= 8;
			}
		}

		/// <summary>
		/// Builds the xref stream for a full save with object streams. Every slot becomes a 1 + n +
		/// 1 byte record, and /Index covers 0 through the last slot. The last slot is given the
		/// stream's own position; because it is written last, its offset sets the byte width n, so
		/// 70000 (0x11170) gives n = 3.
		/// </summary>
		private PdfCosStream CreateXrefStream(SaveContext writer, Int64 trailerPosition)
		{
			//get max xref value
			writer.ObjectOffsets[writer.ObjectOffsets.Length - 1] = trailerPosition;
			var xrefValue = writer.ObjectOffsets[writer.ObjectOffsets.Length - 1];

			var xrefByteLength = 0;

			while (xrefValue > 0)
			{
				xrefByteLength++;
				xrefValue >>= 8;
			}

			var buffer = new Byte[xrefByteLength];

			var stream = new PdfBlockStream();

			//Write free xref
			stream.WriteByte(0);
			WriteLongToByteArray(65535L, buffer);
			stream.Write(buffer, 0, xrefByteLength);
			stream.WriteByte(0);

			Byte type = 0, num = 0;

			for (var i = 1; i < writer.ObjectOffsets.Length; i++)
			{
				type = 1;
				num = 0;

				var val = writer.ObjectOffsets[i];

				// A negative slot is an object-stream entry stored by CompressCosObject as
				// -((stream << 8) + index). For stream 40 and index 3 the slot holds -10243, which
				// is written as type 2, field 40 and index 3.
				if (val < 0)
				{
					val = -val;
					num = (Byte)(val & 0xFF);
					val >>= 8;
					type = 2;
				}

				stream.WriteByte(type);
				WriteLongToByteArray(val, buffer);
				stream.Write(buffer, 0, xrefByteLength);
				stream.WriteByte(num);
			}

			var xrefStream = new PdfCosStream();
			writer.ObjectNumber = xrefStream.SetObjectNumber(writer, writer.ObjectNumber);
			xrefStream.InternalStream = StreamFilters.FlateEncode(stream);
			xrefStream[PdfNames.Filter] = PdfNames.FlateDecode;
			xrefStream[PdfNames.Type] = PdfNames.XRef;
			xrefStream[PdfNames.W] = new PdfCosArray(new double[] { 1, xrefByteLength, 1 });

			var index = new PdfCosArray();
			index.Add(new PdfCosNumber(0));
			index.Add(new PdfCosNumber(writer.ObjectOffsets.Length));
			xrefStream[PdfNames.Index] = index;

			if (mDocumentInformation != null)
			{
				xrefStream[PdfNames.Info] = mDocumentInformation;
			}

			return xrefStream;
		}

		/// <summary>
		/// Builds the xref stream for an incremental update. It has one /Index subsection for each
		/// run of nonzero slots, and every record is type 1 with the offset and 0. The byte width
		/// comes from the second-to-last slot, the last one being the slot reserved for this
		/// stream.
		/// </summary>
		private PdfCosStream CreateXrefDictionary(SaveContext writer)
		{
			//get max xref value
			var xrefValue = writer.ObjectOffsets[writer.ObjectOffsets.Length - 2];
			var xrefByteLength = 0;

			while (xrefValue > 0)
			{
				xrefByteLength++;
				xrefValue >>= 8;
			}

			var buffer = new Byte[xrefByteLength];

			var index = new PdfCosArray();
			var stream = new PdfBlockStream();
			for (var i = 1; i < writer.ObjectOffsets.Length; i++)
			{
				if (writer.ObjectOffsets[i] != 0)
				{
					var j = 0;
					for (var s = i; s < writer.ObjectOffsets.Length && writer.ObjectOffsets[s] != 0; s++)
					{
						j++;
					}
					index.Add(new PdfCosNumber(i));
					index.Add(new PdfCosNumber(j));
					for (var t = i; t < i + j; t++)
					{
						stream.WriteByte(1);
						var val = writer.ObjectOffsets[t];

						WriteLongToByteArray(val, buffer);
						stream.Write(buffer, 0, xrefByteLength);
						stream.WriteByte(0);
					}

					i += j;
				}
			}

			var xrefStream = new PdfCosStream();
			writer.ObjectNumber = xrefStream.SetObjectNumber(writer, writer.ObjectNumber);
			xrefStream.InternalStream = StreamFilters.FlateEncode(stream);
			xrefStream[PdfNames.Filter] = PdfNames.FlateDecode;
			xrefStream[PdfNames.Type] = PdfNames.XRef;
			xrefStream[PdfNames.W] = new PdfCosArray(new double[] { 1, xrefByteLength, 1 });
			xrefStream[PdfNames.Index] = index;

			if (mDocumentInformation != null)
			{
				xrefStream[PdfNames.Info] = mDocumentInformation;
			}

			return xrefStream;
		}

		/// <summary>
		/// Packs the non-stream objects into object streams of at most 256 objects each. Each
		/// stream gets the next outputObjectNumber, which is advanced past the streams created; the
		/// ref parameter returns the next free number to the caller. Each packed object's offset
		/// slot holds the negative stream and index encoding that CreateXrefStream decodes.
		/// </summary>
		private List<PdfCosStream> CompressCosObject(SaveContext writer, List<IIndirectObject> containers, ref Int64 outputObjectNumber)
		{
			var result = new List<PdfCosStream>();

			var localObjectNumber = 0;
			var objectData = new PdfBlockStream();
			var objectWriter = new SaveContext(mRandom.Next(), objectData, new PdfNoSecurityHandler(), false);
			var objectCache = new StringBuilder();

			for (var i = 0; i < containers.Count; i++)
			{
				// The header gathers "number offset " pairs, with offsets measured from the start
				// of the object data, which follows the header in the stream.
				objectCache.AppendFormat("{0} {1} ", containers[i].Number, objectData.Position);

				var dict = containers[i] as PdfCosDictionaryContainer;

				dict.SaveDictionary(objectWriter, 0);

				writer.ObjectOffsets[containers[i].Number] = -((outputObjectNumber << 8) + localObjectNumber);

				localObjectNumber++;

				// The stream is closed after its 256th object or after the last container. The
				// header and the object data are compressed into one stream, with /First set to
				// the header length and /N to the object count.
				if (localObjectNumber > 255 || i == (containers.Count - 1))
				{
					var cosStream = new PdfCosStream();
					var objectCacheBytes = PdfDocEncoding.Instance.GetBytes(objectCache.ToString());
					var compressedStream = new PdfBlockStream();
					var compressor = new ZlibCompressor(compressedStream);

					compressor.Compress(new MemoryStream(objectCacheBytes));
					objectData.Position = 0;
					compressor.Compress(objectData);
					compressor.Finish();
					cosStream.InternalStream = compressedStream;
					cosStream[PdfNames.Filter] = PdfNames.FlateDecode;
					cosStream[PdfNames.Type] = PdfNames.ObjStm;
					cosStream[PdfNames.N] = new PdfCosNumber(localObjectNumber);
					cosStream[PdfNames.First] = new PdfCosNumber(objectCache.Length);
					cosStream.AssignObjectNumber(objectWriter, outputObjectNumber);

					result.Add(cosStream);

					// The buffers and local index are reset so the next object stream starts
					// empty, at index 0.
					objectData.SetLength(0);

					localObjectNumber = 0;
					outputObjectNumber++;
					objectCache.Remove(0, objectCache.Length);
				}
			}

			return result;
		}
	}
}
