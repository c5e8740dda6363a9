/*
 * Checks a PdfFixedDocument's root COS dictionary against PDF/A rules and, only when no rule is
 * broken, sets XMP conformance values and writes the document to a stream. Save creates a fresh
 * formatter and calls BuildNode, which runs catalog-level checks and then walks the page tree. For
 * each page it checks the annotations, the content streams and the resources, and resource checks
 * recurse into XObjects and tiling patterns. Checks do not throw; they append to a shared error
 * list that Save raises as one aggregate exception. CheckOutputIntent sets two colour profile
 * flags that the later colour checks read, so it has to run before the page walk.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using System.IO;

namespace Mivoza.Pdf.Standards
{
	/// <summary>Provides methods to save PDF/A documents.</summary>
	public class PdfAFormatter
	{
		/// <summary>
		/// This constructor is private by default, so instances exist only inside Save. Each call
		/// gets its own empty error list, profile flags and form stack.
		/// </summary>
		PdfAFormatter()
		{
			m_errors = new List<PdfAException>();
		}

		/// <summary>Saves given document as PDF/A document.</summary>
		/// <param name="document">The document to be saved as PDF/A document.</param>
		/// <param name="stream">The stream to save PDF/A document to.</param>
		/// <param name="format">PDF/A validation format defines which PDF/A version to conform to.</param>
		/// <remarks>This method throws <see cref="PdfAAggregateException"/> if document cannot be converted to PDF/A document.</remarks>
		public static void Save(PdfFixedDocument document, Stream stream, PdfAFormat format)
		{
			// The fallback "PDF/A" remains only for a format value that none of the cases match.
			// The chosen text is inserted into every error message as the standard's name.
			string pdfaType = "PDF/A";
			switch (format)
			{
				case PdfAFormat.PdfA1b:
					pdfaType = "PDF/A-1";
					break;
				case PdfAFormat.PdfA2a:
				case PdfAFormat.PdfA2b:
				case PdfAFormat.PdfA2u:
					pdfaType = "PDF/A-2";
					break;
				case PdfAFormat.PdfA3a:
				case PdfAFormat.PdfA3b:
				case PdfAFormat.PdfA3u:
					pdfaType = "PDF/A-3";
					break;
			}
			var f = new PdfAFormatter();
			// FreeIcon runs before any check, so it has already happened when validation then
			// throws.
			document.FreeIcon();
			// Validation starts from the document's root dictionary, from which /Pages, /Names,
			// /OpenAction, /AcroForm and the other catalog keys are read.
			f.BuildNode(document.CosDictionary, format, pdfaType);
			// If any check failed, all collected problems are thrown together, and the metadata
			// below is left untouched and nothing is written to the stream.
			if (f.m_errors.Count > 0)
			{
				throw new PdfAAggregateException(PdfAError.InvalidPdfADocument, "One or more errors have occured.", f.m_errors);
			}
			// These metadata values are set only after validation has passed. ConformanceLevelPart
			// holds the part number and ConformanceLevelConformance the conformance letter, so
			// PdfA2u gives "2" and "U".
			document.XmpMetadata.AppendPdfaSchema = true;
			switch (format)
			{
				case PdfAFormat.PdfA1b:
					document.XmpMetadata.ConformanceLevelPart = "1";
					document.XmpMetadata.ConformanceLevelConformance = "B";
					break;
				case PdfAFormat.PdfA2a:
					document.XmpMetadata.ConformanceLevelPart = "2";
					document.XmpMetadata.ConformanceLevelConformance = "A";
					break;
				case PdfAFormat.PdfA2b:
					document.XmpMetadata.ConformanceLevelPart = "2";
					document.XmpMetadata.ConformanceLevelConformance = "B";
					break;
				case PdfAFormat.PdfA2u:
					document.XmpMetadata.ConformanceLevelPart = "2";
					document.XmpMetadata.ConformanceLevelConformance = "U";
					break;
				case PdfAFormat.PdfA3a:
					document.XmpMetadata.ConformanceLevelPart = "3";
					document.XmpMetadata.ConformanceLevelConformance = "A";
					break;
				case PdfAFormat.PdfA3b:
					document.XmpMetadata.ConformanceLevelPart = "3";
					document.XmpMetadata.ConformanceLevelConformance = "B";
					break;
				case PdfAFormat.PdfA3u:
					document.XmpMetadata.ConformanceLevelPart = "3";
					document.XmpMetadata.ConformanceLevelConformance = "U";
					break;
			}
			// For a format that matched no case above, only AppendPdfaSchema has been changed
			// before writing.
			document.Save(stream);
		}

		/// <summary>
		/// Catalog checks run first and the page walk runs last. CheckOutputIntent must precede
		/// CheckPages because page content, annotation colour, colour space and shading checks read
		/// the RGB and CMYK flags it sets; run earlier, they would report profiles that are present
		/// as missing.
		/// </summary>
		void BuildNode(PdfCosDictionary context, PdfAFormat format, string pdfaType)
		{
			// Embedded files and optional content are rejected only for PDF/A-1; parts 2 and 3
			// skip both checks.
			if (format == PdfAFormat.PdfA1b)
			{
				CheckLaunch(context, pdfaType);
			}
			if (format == PdfAFormat.PdfA1b)
			{
				CheckOC(context, pdfaType);
			}
			CheckAction(context, pdfaType);
			CheckMetadata(context, pdfaType);
			CheckAcroForm(context, pdfaType);
			CheckOutputIntent(context);
			CheckPages(context, format, pdfaType);
		}

		/// <summary>
		/// Reports an error whenever /Names holds an /EmbeddedFiles dictionary, even an empty one.
		/// An /EmbeddedFiles entry of another type is not reported.
		/// </summary>
		void CheckLaunch(PdfCosDictionary context, string standard)
		{
			var names = context[PdfNames.Names] as PdfCosDictionary;
			if(names != null)
			{
				var embeddedfiles = names[PdfNames.EmbeddedFiles] as PdfCosDictionary;
				if(embeddedfiles != null)
				{
					m_errors.Add(new PdfAException(PdfAError.DocumentAttachmentsAreNotAllowed, "Document: File attachments are not allowed in a " + standard + " document."));
				}
			}
		}

		/// <summary>
		/// Any /OCProperties dictionary in the catalog is an error on presence alone, whatever it
		/// contains.
		/// </summary>
		void CheckOC(PdfCosDictionary context, string standard)
		{
			var ocproperties = context[PdfNames.OCProperties] as PdfCosDictionary;
			if (ocproperties != null)
			{
				m_errors.Add(new PdfAException(PdfAError.OptionalContentIsNotAllowed, "Document: Optional content is not allowed in a " + standard + " document."));
			}
		}

		/// <summary>
		/// A catalog /AA is reported on presence alone. The open action is inspected only when it
		/// is a dictionary, so one given as a destination array passes. A missing /S reads as an
		/// empty string, which IsIllegalAction allows.
		/// </summary>
		void CheckAction(PdfCosDictionary context, string standard)
		{
			var actions = context[PdfNames.AA] as PdfCosDictionary;
			if (actions != null)
			{
				m_errors.Add(new PdfAException(PdfAError.DocumentAdditionalActionsAreNotAllowed, "Document: Document additional actions are not allowed in a " + standard + " document."));
			}
			var oaction = context[PdfNames.OpenAction] as PdfCosDictionary;
			if (oaction != null)
			{
				string type = oaction.GetKeyValueAsString("/S", "");
				if (IsIllegalAction(type))
				{
					m_errors.Add(new PdfAException(PdfAError.DocumentOpenActionTypeIsNotAllowed, "Document: The type of the document's open action is not allowed in a " + standard + " document."));
				}
			}
		}

		/// <summary>
		/// /Metadata must be a stream; an entry of any other type is reported the same way as a
		/// missing one.
		/// </summary>
		void CheckMetadata(PdfCosDictionary context, string standard)
		{
			var metadata = context[PdfNames.Metadata] as PdfCosStream;
			if (metadata == null)
			{
				m_errors.Add(new PdfAException(PdfAError.DocumentMetadataIsMissing, "Document: Document metadata is mandatory in a " + standard + " document."));
			}
		}

		/// <summary>
		/// A missing /NeedAppearances counts as false, so only an explicit true is reported. A
		/// document without /AcroForm passes.
		/// </summary>
		void CheckAcroForm(PdfCosDictionary context, string standard)
		{
			var acroform = context[PdfNames.AcroForm] as PdfCosDictionary;
			if (acroform != null)
			{
				bool needappearances = acroform.GetKeyValueAsBool("/NeedAppearances", false);
				if (needappearances)
				{
					m_errors.Add(new PdfAException(PdfAError.DocumentAcroFormNeedAppearancesKeyIsNotAllowed, "Document: The /NeedAppearances key in document's AcroForm cannot be set to true in a " + standard + " document."));
				}
			}
		}

		/// <summary>
		/// Adds no errors and only sets the two profile flags. For every output intent whose /S is
		/// /GTS_PDFA1, it reads /N of the destination profile stream: 3 sets the RGB flag, 4 sets
		/// the CMYK flag, and any other count, such as 1, sets neither. Several intents can set
		/// both flags, nothing clears them, and intents with other subtypes are ignored.
		/// </summary>
		void CheckOutputIntent(PdfCosDictionary context)
		{
			var oi = context[PdfNames.OutputIntents] as PdfCosArray;
			if (oi != null)
			{
				for (int i = 0; i < oi.Length; i++)
				{
					var item = oi[i] as PdfCosDictionary;
					if (item != null)
					{
						string type = item.GetKeyValueAsString("/S", "");
						if (type == "/GTS_PDFA1")
						{
							var profile = item[PdfNames.DestOutputProfile] as PdfCosStream;
							if (profile != null)
							{
								int n = profile.GetKeyValueAsInteger("/N", 0);
								if (n == 3)
								{
									m_rgbOutputProfile = true;
								}
								if (n == 4)
								{
									m_cmykOutputProfile = true;
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// A document without a /Pages dictionary, or whose root has no /Kids array, gets no page,
		/// annotation or resource checks at all.
		/// </summary>
		void CheckPages(PdfCosDictionary context, PdfAFormat format, string pdfaType)
		{
			var pages = context[PdfNames.Pages] as PdfCosDictionary;
			if (pages != null)
			{
				// pindex goes up for every page entry in /Kids, even ones that are skipped, so page
				// numbers in messages stay matched to their array positions. Intermediate /Pages
				// nodes are descended into.
				int pindex = 0;
				var kids = pages[PdfNames.Kids] as PdfCosArray;
				if (kids != null)
				{
					CheckPageTree(kids, ref pindex, format, pdfaType);
				}
			}
		}

		/// <summary>
		/// Recurses depth first and shares one counter by ref, so numbering continues across tree
		/// levels. An entry with its own /Kids array takes no number; every other entry, including
		/// a non-dictionary, takes the next one. Example: /Kids [A, N[B, C], D] numbers A 0, B 1, C
		/// 2, D 3.
		/// </summary>
		void CheckPageTree(PdfCosArray kids, ref int pindex, PdfAFormat format, string pdfaType)
		{
			for (int k = 0; k < kids.Length; k++)
			{
				var kid = kids[k] as PdfCosDictionary;
				var subkids = kid == null ? null : kid[PdfNames.Kids] as PdfCosArray;
				if (subkids != null)
				{
					CheckPageTree(subkids, ref pindex, format, pdfaType);
					continue;
				}
				if (kid != null)
				{
					CheckPage(kid, pindex, format, pdfaType);
				}
				pindex++;
			}
		}

		/// <summary>
		/// Checks a leaf page in a fixed order: annotations, then content streams, then the page's
		/// own /Resources, labelled "Page n" with n counted from 0. A page without a /Resources
		/// dictionary passes that step because CheckResources returns on null.
		/// </summary>
		void CheckPage(PdfCosDictionary context, int pindex, PdfAFormat format, string pdfaType)
		{
			CheckPageAnnotations(context, pindex, format, pdfaType);
			CheckPageContent(context, pindex, pdfaType);
			var r = context[PdfNames.Resources] as PdfCosDictionary;
			CheckResources(r, "Page " + pindex, format, pdfaType);
		}

		/// <summary>
		/// /Contents may be a single stream or an array of streams. A single stream is wrapped in a
		/// temporary array so that one loop handles both cases, and a missing entry leaves the
		/// array empty so nothing is parsed.
		/// </summary>
		void CheckPageContent(PdfCosDictionary context, int pindex, string pdfaType)
		{
			var stream = context[PdfNames.Contents] as PdfCosArray;
			if (stream == null)
			{
				stream = new PdfCosArray();
				var c = context[PdfNames.Contents] as PdfCosStream;
				if (c != null)
				{
					stream.Add(c);
				}
			}
			// One parser handles all of the page's streams. After each stream its values are OR-ed
			// into these flags, so a value set by any stream stays set for the whole page.
			bool domore = false, stroke = false, done = false;
			var cc = new ColorUsageParser();
			cc.Context = context;
			for (int i = 0; i < stream.Length; i++)
			{
				var s = stream[i] as PdfCosStream;
				if (s != null)
				{
					// The position of the internal stream is saved before decoding and restored
					// afterwards, so that parsing for this check does not move it for later reads.
					long position = s.InternalStream.Position;
					cc.ParseContent(s.DecodedStream, false, false);
					s.InternalStream.Position = position;
				}
				domore = domore || cc.CleanStream;
				stroke = stroke || cc.CopyDialog;
				done = done || cc.DeleteDialog;
			}
			// HandleEndParsing is called once, after all streams, because the streams of one page
			// are parsed as a single sequence by the same ColorUsageParser.
			cc.HandleEndParsing();
			// The page is reported when the parser's CleanStream or CopyDialog value was set and
			// the output intents gave neither an RGB nor a CMYK profile. Either kind of profile is
			// enough to pass.
			if (domore || stroke)
			{
				if (!(m_rgbOutputProfile || m_cmykOutputProfile))
				{
					m_errors.Add(new PdfAException(PdfAError.RgbCmykMixIsNotAllowed, "Page " + pindex + ": RGB and/or CMYK colors cannot be used if the document does not include an output profile."));
				}
			}
		}

		/// <summary>
		/// Each annotation's position in /Annots, counted from 0, is its index in messages. Every
		/// annotation gets the general checks, and widgets also get the widget checks, so a widget
		/// can collect errors from both.
		/// </summary>
		void CheckPageAnnotations(PdfCosDictionary context, int pindex, PdfAFormat format, string pdfaType)
		{
			var annots = context.GetKeyValueAsArray("/Annots", null);
			if (annots != null)
			{
				for (int i = 0; i < annots.Length; i++)
				{
					var annot = annots[i] as PdfCosDictionary;
					string subtype = annot.GetKeyValueAsString("/Subtype", "");
					CheckAnnotation(annot, pindex, i, format, pdfaType);
					if (subtype == "/Widget")
					{
						CheckWidgetAnnotationAction(annot, pindex, i, format, pdfaType);
					}
				}
			}
		}

		/// <summary>
		/// Errors accumulate, so one annotation can raise many. The only early exits are the two
		/// missing-appearance cases, which return before any appearance resources are checked.
		/// </summary>
		void CheckAnnotation(PdfCosDictionary context, int pindex, int aindex, PdfAFormat format, string pdfaType)
		{
			string subtype = context.GetKeyValueAsString("/Subtype", "");
			// A missing /Subtype reads as an empty string, which is not in the list, so it is
			// reported with an empty name in the message.
			bool isValid = subtype == "/Text" ||
			subtype == "/Link" ||
			subtype == "/FreeText" ||
			subtype == "/Line" ||
			subtype == "/Square" ||
			subtype == "/Circle" ||
			subtype == "/Highlight" ||
			subtype == "/Underline" ||
			subtype == "/Squiggly" ||
			subtype == "/StrikeOut" ||
			subtype == "/Stamp" ||
			subtype == "/Ink" ||
			subtype == "/Popup" ||
			subtype == "/Widget" ||
			subtype == "/PrinterMark" ||
			subtype == "/TrapNet";
			if(!isValid)
			{
				m_errors.Add(new PdfAException(PdfAError.AnnotationTypeIsNotAllowed, "Page " + pindex + " Annotation " + aindex + ": Annotation type \"" + subtype + "\" is not allowed in a " + pdfaType + " document."));
			}
			// An /AA on any annotation is reported on presence alone, whatever its entries.
			var annotaction = context[PdfNames.AA] as PdfCosDictionary;
			if (annotaction != null)
			{
				m_errors.Add(new PdfAException(PdfAError.AnnotationAdditionalActionsAreNotAllowed, ""));
			}
			var a = context[PdfNames.A] as PdfCosDictionary;
			if (a != null)
			{
				string type = a.GetKeyValueAsString("/S", "");
				if (IsIllegalAction(type))
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationActionTypeIsNotAllowed, "Page " + pindex + " Annotation " + aindex + ": Annotation action type \"" + type + "\" is not allowed in a " + pdfaType + " document."));
				}
			}
			// Only PDF/A-1 checks opacity. A missing /CA counts as 1 and passes, and any value
			// below 1 is reported.
			if(format == PdfAFormat.PdfA1b)
			{
				double ca = context.GetKeyValueAsNumber("/CA", 1);
				if(ca < 1)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationOpacityIsNotAllowed, "Page " + pindex + " Annotation " + aindex + ": Annotation opacity cannot be less than 1 in a " + pdfaType + " document."));
				}
			}
			// A missing /F is reported once and the flag tests are skipped. When /F is present, it
			// is read as an integer bit set.
			if(context[PdfNames.F] == null)
			{
				m_errors.Add(new PdfAException(PdfAError.AnnotationFKeyIsMissing, "Page " + pindex + " Annotation " + aindex + ": Annotation F (Flags) key is mandatory in a " + pdfaType + " document."));
			}
			else
			{
				int f = context.GetKeyValueAsInteger("/F", 0);
				// Bit 1 (Invisible) and bit 2 (Hidden) must be clear, and bit 4 (Print) must be
				// set. Example: F 4 passes, F 6 is reported as hidden, and F 0 is reported as
				// unprintable.
				if ((f & 0x01) == 0x01)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationIsNotVisible, "Page " + pindex + " Annotation " + aindex + ": Invisible annotation is not allowed in a " + pdfaType + " document."));
				}
				if ((f & 0x02) == 0x02)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationIsHidden, "Page " + pindex + " Annotation " + aindex + ": Annotation cannot be hidden in a " + pdfaType + " document."));
				}
				if ((f & 0x04) == 0x00)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationIsNotPrintable, "Page " + pindex + " Annotation " + aindex + ": Unprintable annotation is not allowed in a " + pdfaType + " document."));
				}
				// Text annotations also need NoZoom (8) and NoRotate (16), so a passing text
				// annotation has at least 4 + 8 + 16 = 28.
				if(subtype == "/Text")
				{
					if((f & 0x08) == 0x00)
					{
						m_errors.Add(new PdfAException(PdfAError.TextAnnotationCanBeZoomed, "Page " + pindex + " Annotation " + aindex + ": Text annotation with NoZoom flag set to false is not allowed in a " + pdfaType + " document."));
					}
					if ((f & 0x10) == 0x00)
					{
						m_errors.Add(new PdfAException(PdfAError.TextAnnotationCanBeRotated, "Page " + pindex + " Annotation " + aindex + ": Text annotation with NoRotate flag set to false is not allowed in a " + pdfaType + " document."));
					}
				}
			}
			// A /C that is not an array leaves cisRgb true and passes. An array passes only with
			// exactly three components and an RGB output profile. Example: [1 0 0] without an RGB
			// intent is reported, and [0 0 0 1] is reported whatever the profile.
			if (context[PdfNames.C] != null)
			{
				bool cisRgb = true;
				var c = context[PdfNames.C] as PdfCosArray;
				if (c != null)
				{
					if (c.Length != 3 || (c.Length == 3 && !m_rgbOutputProfile))
					{
						cisRgb = false;
					}
				}
				if (!cisRgb)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationColorIsNotRgb, "Page " + pindex + " Annotation " + aindex + ": Annotation color must be RGB and document Output Profile must be RGB in a " + pdfaType + " document."));
				}
			}
			// /IC follows the same rule as /C: exactly three components plus an RGB output
			// profile.
			if (context[PdfNames.IC] != null)
			{
				bool icisRgb = true;
				var ic = context[PdfNames.IC] as PdfCosArray;
				if (ic != null)
				{
					if (ic.Length != 3 || (ic.Length == 3 && !m_rgbOutputProfile))
					{
						icisRgb = false;
					}
				}
				if (!icisRgb)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationInteriorColorIsNotRgb, "Page " + pindex + " Annotation " + aindex + ": Annotation interior color must be RGB and document Output Profile must be RGB in a " + pdfaType + " document."));
				}
			}
			// Without /AP no appearance checks run here; widgets get a separate presence check.
			var ap = context[PdfNames.AP] as PdfCosDictionary;
			if (ap != null)
			{
				if (ap[PdfNames.N] == null)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationNormalAppearanceIsMissing, "Page " + pindex + " Annotation " + aindex + ": Annotation normal appearance is mandatory in a " + pdfaType + " document."));
					return;
				}
				// Any key besides /N, such as /D or /R, makes the count differ from 1 and is
				// reported, but checking continues.
				if (ap.Count != 1)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationAppearancesAreNotAllowed, "Page " + pindex + " Annotation " + aindex + ": Annotation down and rollover appearances are not allowed in a " + pdfaType + " document."));
				}
				// An /N that is not read as a dictionary is reported as missing and ends the
				// checks for this annotation.
				var n = ap[PdfNames.N] as PdfCosDictionary;
				if (n == null)
				{
					m_errors.Add(new PdfAException(PdfAError.AnnotationNormalAppearanceIsMissing, "Page " + pindex + " Annotation " + aindex + ": Annotation normal appearance is mandatory in a " + pdfaType + " document."));
					return;
				}
				// An /N with /BBox is treated as the appearance form itself, and its resources are
				// checked. Without /BBox, /N is treated as a set of appearance states, and each
				// state must be a stream whose resources are checked under the same label.
				if (n[PdfNames.BBox] != null)
				{
					var r = n[PdfNames.Resources] as PdfCosDictionary;
					CheckResources(r, "Page " + pindex + " Annotation " + aindex, format, pdfaType);
				}
				else
				{
				    foreach(string key in n.Keys)
					{
						var f = n[key] as PdfCosStream;
						if (f == null)
						{
							m_errors.Add(new PdfAException(PdfAError.AnnotationAppearanceIsInvalid, "Page " + pindex + " Annotation " + aindex + ": Annotation normal appearance must be a form XObject in a " + pdfaType + " document."));
						}
						else
						{
							var r = f[PdfNames.Resources] as PdfCosDictionary;
							CheckResources(r, "Page " + pindex + " Annotation " + aindex, format, pdfaType);
						}
					}
				}
			}
		}

		/// <summary>
		/// Any /A on a widget is reported whatever its type, so a widget whose action type is also
		/// forbidden gets two errors. A missing or empty /AP is reported. Then each ancestor
		/// reached through /Parent that has /AA adds one error; the widget's own /AA is handled by
		/// CheckAnnotation.
		/// </summary>
		void CheckWidgetAnnotationAction(PdfCosDictionary context, int pindex, int aindex, PdfAFormat format, string pdfaType)
		{
			var a = context[PdfNames.A] as PdfCosDictionary;
			if (a != null)
			{
				m_errors.Add(new PdfAException(PdfAError.FieldWidgetActionIsNotAllowed, "Page " + pindex + " Widget annotation " + aindex + ": Widget action is not allowed in a " + pdfaType + " document."));
			}
			var ap = context[PdfNames.AP] as PdfCosDictionary;
			if (ap == null || ap.Count == 0)
			{
				m_errors.Add(new PdfAException(PdfAError.FieldWidgetAppearanceIsMissing, "Page " + pindex + " Widget annotation " + aindex + ": Widget normal appearance is mandatory in a " + pdfaType + " document."));
			}
			var parent = context[PdfNames.Parent] as PdfCosDictionary;
			// The walk stops at the first /Parent that is missing or is not a dictionary.
			while (parent != null)
			{
				var aa = parent[PdfNames.AA] as PdfCosDictionary;
				if (aa != null)
				{
					m_errors.Add(new PdfAException(PdfAError.FieldAdditionalActionsAreNotAllowed, "Page " + pindex + " Widget annotation " + aindex + ": Widget additional actions are not allowed in a " + pdfaType + " document."));
				}
				parent = parent[PdfNames.Parent] as PdfCosDictionary;
			}
		}

		/// <summary>
		/// Shared by pages, annotation appearances, XObjects and tiling patterns, and a null
		/// dictionary passes. Each category is checked only when its entry is a dictionary; absent
		/// categories are skipped.
		/// </summary>
		void CheckResources(PdfCosDictionary resources, string location, PdfAFormat format, string pdfaType)
		{
			if (resources == null)
			{
				return;
			}
			var xobject = resources[PdfNames.XObject] as PdfCosDictionary;
			if (xobject != null)
			{
				CheckXObjectResources(xobject, location, format, pdfaType);
			}
			var font = resources[PdfNames.Font] as PdfCosDictionary;
			if (font != null)
			{
				CheckFontResources(font, location, pdfaType);
			}
			var extgstate = resources[PdfNames.ExtGState] as PdfCosDictionary;
			if (extgstate != null)
			{
				CheckExtGStateResources(extgstate, location, format, pdfaType);
			}
			var colorspace = resources[PdfNames.ColorSpace] as PdfCosDictionary;
			if (colorspace != null)
			{
				CheckColorSpaceResources(colorspace, location, pdfaType);
			}
			var pattern = resources[PdfNames.Pattern] as PdfCosDictionary;
			if (pattern != null)
			{
				CheckPatternResources(pattern, location, format, pdfaType);
			}
			var shading = resources[PdfNames.Shading] as PdfCosDictionary;
			if (shading != null)
			{
				CheckShadingResources(shading, location);
			}
		}

		/// <summary>
		/// For each XObject, the PDF/A-1 transparency check runs first, then checks chosen by
		/// /Subtype. /PS is reported outright. Labels are the location, a space and the key.
		/// </summary>
		void CheckXObjectResources(PdfCosDictionary context, string location, PdfAFormat format, string pdfaType)
		{
			foreach(string key in context.Keys)
			{
				var x = context[key] as PdfCosStream;
				if (format == PdfAFormat.PdfA1b)
				{
					CheckTransparency(x, location + " " + key, pdfaType);
				}
				string type = x.GetKeyValueAsString("/Subtype", "");
				if (type == "/Image")
				{
					CheckImage(x, location + " " + key, pdfaType);
				}
				if (type == "/Form")
				{
					CheckForm(x, location + " " + key, pdfaType);
				}
				if (type == "/PS")
				{
					m_errors.Add(new PdfAException(PdfAError.PostScriptFormXObjectIsNotAllowed, location + " " + key + " XObject resource: PostScript form XObject is not allowed in a " + pdfaType + " document."));
				}
				// The nested resources are checked with the same location, so their errors don't
				// name the XObject key. Form XObjects already being checked further up are not
				// entered again.
				PdfCosDictionary r = x[PdfNames.Resources] as PdfCosDictionary;
				// Any XObject stream with /Resources, image or form, takes part in this guard.
				// Because the stream is removed after its resources are checked, the set holds
				// only the current chain, so a form used by several pages or siblings is checked
				// at each use.
				if(r != null && m_formStack.Add(x))
				{
					CheckResources(r, location, format, pdfaType);
					m_formStack.Remove(x);
				}
			}
		}

		/// <summary>
		/// Called only for PDF/A-1. A missing /SMask reads as /None and passes, and any other value
		/// read is reported. A /Group is reported only when its /S is /Transparency.
		/// </summary>
		void CheckTransparency(PdfCosStream context, string location, string pdfaType)
		{
			string smask = context.GetKeyValueAsString("/SMask", "/None");
			if (smask != "/None")
			{
				m_errors.Add(new PdfAException(PdfAError.XObjectSoftMaskIsNotAllowed, location + " XObject Resource: XObject softmask is not allowed in a " + pdfaType + " document."));
			}
			var group = context[PdfNames.Group] as PdfCosDictionary;
			if (group != null)
			{
				string subtype = group.GetKeyValueAsString("/S", "");
				if (subtype == "/Transparency")
				{
					m_errors.Add(new PdfAException(PdfAError.XObjectTransparencyGroupIsNotAllowed, location + " XObject Resource: XObject transparency group is not allowed in a " + pdfaType + " document."));
				}
			}
		}

		/// <summary>
		/// /Alternates and /OPI are reported on presence, /Interpolate only when true. A missing
		/// /Intent reads as /RelativeColorimetric and passes, and any name outside the four
		/// standard rendering intents is reported.
		/// </summary>
		void CheckImage(PdfCosStream context, string location, string pdfaType)
		{
			if (context[PdfNames.Alternates] != null)
			{
				m_errors.Add(new PdfAException(PdfAError.ImageAlternatesKeyIsNotAllowed, location + " XObject Resource: /Alternates key in image XObject is not allowed in a " + pdfaType + " document."));
			}
			if (context[PdfNames.OPI] != null)
			{
				m_errors.Add(new PdfAException(PdfAError.ImageOPIKeyIsNotAllowed, location + " XObject Resource: /OPI key in image XObject is not allowed in a " + pdfaType + " document."));
			}
			bool interpolate = context.GetKeyValueAsBool("/Interpolate", false);
			if (interpolate)
			{
				m_errors.Add(new PdfAException(PdfAError.ImageInterpolateKeyIsNotAllowed, location + " XObject Resource: /Interpolate key in image XObject is not allowed in a " + pdfaType + " document."));
			}
			string intent = context.GetKeyValueAsString("/Intent", "/RelativeColorimetric");
			if (intent != "/RelativeColorimetric" && intent != "/AbsoluteColorimetric" && intent != "/Perceptual" && intent != "/Saturation")
			{
				m_errors.Add(new PdfAException(PdfAError.ImageRenderingIntentIsNotAllowed, location + " XObject Resource: /Intent key in image XObject has a value that is not allowed in a " + pdfaType + " document."));
			}
		}

		/// <summary>
		/// /OPI, /Subtype2, /PS and /Ref are each reported on presence alone, so one form can gain
		/// up to four errors here.
		/// </summary>
		void CheckForm(PdfCosStream context, string location, string pdfaType)
		{
			if (context[PdfNames.OPI] != null)
			{
				m_errors.Add(new PdfAException(PdfAError.XObjectOPIKeyIsNotAllowed, location + " XObject Resource: /OPI key in form XObject is not allowed in a " + pdfaType + " document."));
			}
			if (context[PdfNames.Subtype2] != null)
			{
				m_errors.Add(new PdfAException(PdfAError.XObjectSubtype2KeyIsNotAllowed, location + " XObject Resource: /Subtype2 key in form XObject is not allowed in a " + pdfaType + " document."));
			}
			if (context[PdfNames.PS] != null)
			{
				m_errors.Add(new PdfAException(PdfAError.XObjectPSKeyIsNotAllowed, location + " XObject Resource: /PS key in form XObject is not allowed in a " + pdfaType + " document."));
			}
			if (context[PdfNames.Ref] != null)
			{
				m_errors.Add(new PdfAException(PdfAError.XObjectRefKeyIsNotAllowed, location + " XObject Resource: /Ref key in form XObject is not allowed in a " + pdfaType + " document."));
			}
		}

		/// <summary>
		/// Each font is checked under the location plus its key. A font shared by several pages is
		/// checked, and reported, once per page.
		/// </summary>
		void CheckFontResources(PdfCosDictionary context, string location, string pdfaType)
		{
			foreach(string key in context.Keys)
			{
				var f = context[key] as PdfCosDictionary;
				CheckFont(f, location + " " + key, pdfaType);
			}
		}

		/// <summary>
		/// A font without its own descriptor is treated as composite: its first /DescendantFonts
		/// entry replaces context, so the subtype test uses the descendant's /Subtype. If no
		/// descriptor is found either way, the font is reported as base 14 and the check ends.
		/// Example: a Type0 font whose first descendant is /CIDFontType2 with a FontFile2 stream
		/// passes.
		/// </summary>
		void CheckFont(PdfCosDictionary context, string location, string pdfaType)
		{
			var descriptor = context[PdfNames.FontDescriptor] as PdfCosDictionary;
			if(descriptor == null)
			{
				var descendants = context[PdfNames.DescendantFonts] as PdfCosArray;
				if(descendants != null)
				{
					context = descendants[0] as PdfCosDictionary;
					if(context != null)
					{
						descriptor = context[PdfNames.FontDescriptor] as PdfCosDictionary;
					}
				}
			}
			if(descriptor == null)
			{
				m_errors.Add(new PdfAException(PdfAError.StandardPdfFontIsNotAllowed, location + " Font Resource: Standard base 14 PDF fonts are not allowed in a " + pdfaType + " document."));
				return;
			}
			// A font file entry counts only when it is a stream.
			bool f1 = !(descriptor[PdfNames.FontFile] as PdfCosStream == null);
			bool f2 = !(descriptor[PdfNames.FontFile2] as PdfCosStream == null);
			bool f3 = !(descriptor[PdfNames.FontFile3] as PdfCosStream == null);
			string subtype = context.GetKeyValueAsString("/Subtype", "");
			if (subtype == "/Type1" && !f3 && !f1)
			{
				m_errors.Add(new PdfAException(PdfAError.Type1FontIsNotEmbedded, location + " Font Resource: Type1 font must be embedded in a " + pdfaType + " document."));
			}
			// /Type1 needs FontFile or FontFile3, /TrueType and /CIDFontType2 need FontFile2, and
			// /CIDFontType0 needs FontFile3. Other subtypes, such as /Type3, get no embedding
			// test.
			if (subtype == "/TrueType" || subtype == "/CIDFontType2")
			{
				if (!f2)
				{
					m_errors.Add(new PdfAException(PdfAError.TrueTypeFontIsNotEmbedded, location + " Font Resource: TrueType font must be embedded in a " + pdfaType + " document."));
				}
			}
			if(subtype == "/CIDFontType0" && !f3)
			{
				m_errors.Add(new PdfAException(PdfAError.Type0FontIsNotEmbedded, location + " Font Resource: Type0 font must be embedded in a " + pdfaType + " document."));
			}
		}

		/// <summary>
		/// Each graphics state is checked under the location plus its key. CheckExtGState is also
		/// called directly for shading patterns.
		/// </summary>
		void CheckExtGStateResources(PdfCosDictionary context, string location, PdfAFormat format, string pdfaType)
		{
			foreach(string key in context.Keys)
			{
				var e = context[key] as PdfCosDictionary;
				CheckExtGState(e, location + " " + key, format, pdfaType);
			}
		}

		/// <summary>
		/// /TR is reported on presence. A missing /TR2 reads as /Default and a missing /RI as
		/// /RelativeColorimetric, and both pass.
		/// </summary>
		void CheckExtGState(PdfCosDictionary context, string location, PdfAFormat format, string pdfaType)
		{
			if (context[PdfNames.TR] != null)
			{
				m_errors.Add(new PdfAException(PdfAError.ExtendedGraphicStateTRKeyIsNotAllowed, location + " Extended Graphic State Resource: /TR key is not allowed in an extended graphic state in a " + pdfaType + " document."));
			}
			string tr2 = context.GetKeyValueAsString("/TR2", "/Default");
			if (tr2 != "/Default")
			{
				m_errors.Add(new PdfAException(PdfAError.ExtendedGraphicStateTR2KeyIsNotAllowed, location + " Extended Graphic State Resource: /TR2 key with a value other than \"Default\" is not allowed in an extended graphic state in a " + pdfaType + " document."));
			}
			string ri = context.GetKeyValueAsString("/RI", "/RelativeColorimetric");
			if (ri != "/RelativeColorimetric" && ri != "/AbsoluteColorimetric" && ri != "/Perceptual" && ri != "/Saturation")
			{
				m_errors.Add(new PdfAException(PdfAError.ExtendedGraphicStateRenderingIntentIsNotAllowed, location + " Extended Graphic State Resource: Rendering intent \"" + ri + "\" is not allowed in an extended graphic state in a " + pdfaType + " document."));
			}
			// For PDF/A-1 only, /SMask must be /None, /BM must be /Normal or /Compatible, and /CA
			// and /ca must equal 1, with a missing alpha counting as 1. Example: /ca 0.5 raises
			// the fill error, and /CA 1.5 raises the stroke error because both bounds are tested.
			if (format == PdfAFormat.PdfA1b)
			{
				string smask = context.GetKeyValueAsString("/SMask", "/None");
				if (smask != "/None")
				{
					m_errors.Add(new PdfAException(PdfAError.ExtendedGraphicStateSoftMaskIsNotAllowed, location + " Extended Graphic State Resource: Softmask is not allowed in an extended graphic state in a " + pdfaType + " document."));
				}
				string blend = context.GetKeyValueAsString("/BM", "/Normal");
				if (blend != "/Normal" && blend != "/Compatible")
				{
					m_errors.Add(new PdfAException(PdfAError.ExtendedGraphicStateBlendModeIsNotAllowed, location + " Extended Graphic State Resource: Blend mode \"" + blend + "\" is not allowed in an extended graphic state in a " + pdfaType + " document."));
				}
				double alpha = context.GetKeyValueAsNumber("/CA", 1);
				if(alpha < 1 || alpha > 1)
				{
					m_errors.Add(new PdfAException(PdfAError.ExtendedGraphicStateAlphaChannelIsNotAllowed, location + " Extended Graphic State Resource: Stroke alpha with a value less than 1 is not allowed in an extended graphic state in a " + pdfaType + " document."));
				}
				alpha = context.GetKeyValueAsNumber("/ca", 1);
				if(alpha < 1 || alpha > 1)
				{
					m_errors.Add(new PdfAException(PdfAError.ExtendedGraphicStateAlphaChannelIsNotAllowed, location + " Extended Graphic State Resource: Fill alpha with a value less than 1 is not allowed in an extended graphic state in a " + pdfaType + " document."));
				}
			}
		}

		/// <summary>
		/// Only array-valued /Separation and /DeviceN entries are examined. Element 2 of either is
		/// its alternate space, and only the names /DeviceRGB and /DeviceCMYK there set a flag.
		/// Name-valued entries, other families and alternates given as arrays are ignored.
		/// </summary>
		void CheckColorSpaceResources(PdfCosDictionary context, string location, string pdfaType)
		{
			bool rgb = false, cmyk = false;
			string[] keys = context.Keys;
			for (int i = 0; i < keys.Length; i++)
			{
				var c = context.GetKeyValueAsArray(keys[i], null);
				if (c != null)
				{
					var type = c[0] as PdfCosName;
					if (type != null)
					{
						if (type.Value == "/Separation")
						{
							var cs = c[2] as PdfCosName;
							if (cs != null)
							{
								if (cs.Value == "/DeviceRGB")
								{
									rgb = true;
								}
								if (cs.Value == "/DeviceCMYK")
								{
									cmyk = true;
								}
							}
						}
						if (type.Value == "/DeviceN")
						{
							var cs = c[2] as PdfCosName;
							if (cs != null)
							{
								if (cs.Value == "/DeviceRGB")
								{
									rgb = true;
								}
								if (cs.Value == "/DeviceCMYK")
								{
									cmyk = true;
								}
							}
						}
					}
				}
			}
			// The flags cover the whole dictionary. Example: CS0 with an RGB alternate and CS1
			// with a CMYK alternate give one mix error, plus one profile error for each kind whose
			// output profile flag is unset.
			if (rgb)
			{
				if (cmyk)
				{
					m_errors.Add(new PdfAException(PdfAError.RgbCmykMixIsNotAllowed, location + " ColorSpace Resource: RGB and CMYK colors cannot be used in the same time in a " + pdfaType + " document."));
				}
			}
			if (rgb)
			{
				if (!m_rgbOutputProfile)
				{
					m_errors.Add(new PdfAException(PdfAError.RgbOutputProfileDoesNotMatchDocumentContent, location + " ColorSpace Resource: ColorSpace uses RGB colors but the document Output Profile is not set to RGB."));
				}
			}
			if (cmyk)
			{
				if (!m_cmykOutputProfile)
				{
					m_errors.Add(new PdfAException(PdfAError.CmykOutputProfileDoesNotMatchDocumentContent, location + " ColorSpace Resource: ColorSpace uses CMYK colors but the document Output Profile is not set to CMYK."));
				}
			}
		}

		/// <summary>
		/// A missing /PatternType reads as 1. Type 1 (tiling) has its resources checked with "
		/// Pattern Resource" added to the label, type 2 (shading) has its /ExtGState and /Shading
		/// checked, and other types are skipped.
		/// </summary>
		void CheckPatternResources(PdfCosDictionary context, string location, PdfAFormat format, string pdfaType)
		{
			foreach(string key in context.Keys)
			{
				var name = PdfNames.GetMatchingName(key);
				var p = context[name] as PdfCosDictionary;
				int type = p.GetKeyValueAsInteger("/PatternType", 1);
				switch (type)
				{
					case 1:
						var r = p[PdfNames.Resources] as PdfCosDictionary;
						if (r != null)
						{
							CheckResources(r, location + " " + key + " Pattern Resource", format, pdfaType);
						}
						break;
					case 2:
						var e = p[PdfNames.ExtGState] as PdfCosDictionary;
						if (e != null)
						{
							CheckExtGState(e, location + " " + key, format, pdfaType);
						}
						var s = p[PdfNames.Shading] as PdfCosDictionary;
						if(s != null)
						{
							CheckShading(s, location + " " + key);
						}
						break;
				}
			}
		}

		/// <summary>
		/// Each shading is checked under the location plus its key.
		/// </summary>
		void CheckShadingResources(PdfCosDictionary context, string location)
		{
			foreach (string key in context.Keys)
			{
				var s = context[key] as PdfCosDictionary;
				CheckShading(s, location + " " + key);
			}
		}

		/// <summary>
		/// Only the names /DeviceRGB, /DeviceGray and /DeviceCMYK lead to a check, and any other
		/// value read passes. Example: /DeviceGray passes with only a CMYK profile or only an RGB
		/// profile, while /DeviceCMYK needs the CMYK flag.
		/// </summary>
		void CheckShading(PdfCosDictionary context, string location)
		{
			string cs = context.GetKeyValueAsString("/ColorSpace", "");
			// A gray shading needs either an RGB or a CMYK output profile. With neither, it
			// raises the RGB error.
			if (cs == "/DeviceRGB" || (cs == "/DeviceGray" && !m_cmykOutputProfile))
			{
				if (!m_rgbOutputProfile)
				{
					m_errors.Add(new PdfAException(PdfAError.RgbOutputProfileDoesNotMatchDocumentContent, location + " Shading Resource: Shading content uses RGB colors but the document Output Profile is not set to RGB."));
				}
			}
			if (cs == "/DeviceCMYK")
			{
				if (!m_cmykOutputProfile)
				{
					m_errors.Add(new PdfAException(PdfAError.CmykOutputProfileDoesNotMatchDocumentContent, location + " Shading Resource: Shading content uses CMYK colors but the document Output Profile is not set to CMYK."));
				}
			}
		}

		/// <summary>
		/// Matches the action name exactly and case-sensitively, including its slash, against six
		/// names. Any other value, including the empty string from a missing /S, is allowed. Both
		/// the open-action check and the annotation action check use it.
		/// </summary>
		bool IsIllegalAction(string actionType)
		{
			if(actionType == "/Launch")
			{
				return true;
			}
			if(actionType == "/Sound")
			{
				return true;
			}
			if(actionType == "/Movie")
			{
				return true;
			}
			if(actionType == "/ResetForm")
			{
				return true;
			}
			if(actionType == "/ImportData")
			{
				return true;
			}
			if(actionType == "/JavaScript")
			{
				return true;
			}
			return false;
		}
		/// <summary>
		/// Every check appends here and Save reads the list once. Entries are never removed.
		/// </summary>
		List<PdfAException> m_errors;
		/// <summary>
		/// Holds the XObject streams whose resources are currently being descended into, so a
		/// stream already on that chain is not entered again.
		/// </summary>
		HashSet<PdfCosStream> m_formStack = new HashSet<PdfCosStream>();
		/// <summary>
		/// Both profile flags are set only by CheckOutputIntent and read by the page content,
		/// annotation colour, colour space and shading checks.
		/// </summary>
		bool m_rgbOutputProfile;
		bool m_cmykOutputProfile;
	}
}
