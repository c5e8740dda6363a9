/*
 * Wraps a PDF annotation dictionary and exposes its entries as typed properties, reading and
 * writing the dictionary directly rather than holding separate copies for most values. Annotations
 * are built either from scratch with default entries or from a loaded dictionary through
 * CreateAnnotation, which picks a subclass by /Subtype. The loading constructor caches the normal
 * appearance stream and the actions from /AA and /A, and the event setters write those actions
 * back through OpenNode. Page placement links the visual rectangle to /Rect and can take over the
 * page rotation. Flatten draws the appearance into a shared page content stream through CopyView
 * and then removes the annotation from the page.
 */
using System;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Annotations
{
		/// <summary>
		/// Represents the base PDF annotation.
		/// </summary>
		/// <remarks>This class is defined in the PDF 32000-1:2008 specification.</remarks>
		public class PdfAnnotation
		{
				protected double[] doubleBuffer;
				protected PdfAnnotationType annotationType;
				private PdfCosDictionary cosDictionary;
				/// <summary>
				/// These eight fields cache the actions behind the mouse and page event properties;
				/// each setter pairs one field with one /AA key (E, X, D, U, PO, PC, PV, PI) and
				/// mirrors it there through OpenNode.
				/// </summary>
				private PdfAction childWindow;
				private PdfAction optionsMap;
				private PdfAction fontInitialized;
				private PdfAction currentHandler;
				private PdfAction logToken;
				private PdfAction keywordsCount;
				private PdfAction valuesHandle;
				private PdfAction activeValues;
				/// <summary>
				/// Null until the Page setter runs; VisualRectangle and the page conversion both
				/// depend on it being set.
				/// </summary>
				protected PdfPage page;
				/// <summary>
				/// Holds the visual rectangle until a page is known; the Page setter then converts
				/// it into /Rect.
				/// </summary>
				protected PdfVisualRectangle visualRectangle;
				/// <summary>
				/// Wrapper around the /AP /N stream, filled by SortComponent on load or by the
				/// NormalAppearance setter; the Rotation setter keeps its FormatClient in step.
				/// </summary>
				protected PdfAnnotationAppearance appearance;
				/// <summary>
				/// Cleared by the NormalAppearance setter when a caller supplies a non-null
				/// appearance.
				/// </summary>
				protected bool isStandardAppearance = true;

				#region Constructors

				/// <summary>
				/// Builds a new annotation with defaults: /F of 4 so only the Print flag is set, /M
				/// and CreationDate from the current time, a fresh GUID in /NM, and a 1 by 1
				/// rectangle at the origin.
				/// </summary>
				protected PdfAnnotation()
				{
						doubleBuffer = new double[32];
						cosDictionary = new PdfCosDictionaryContainer();
						cosDictionary[PdfNames.Type] = PdfNames.Annot;
						cosDictionary[PdfNames.F] = new PdfCosNumber(4); //print flag is set.
						cosDictionary[PdfNames.M] = new PdfCosString(PdfStringHelper.ToPdfDate(DateTime.Now));
						cosDictionary[PdfNames.NM] = new PdfCosString(Guid.NewGuid().ToString("D"));
						cosDictionary[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
						visualRectangle = new PdfVisualRectangle(0, 0, 1, 1);
						annotationType = PdfAnnotationType.Unknown;
						CreationDate = DateTime.Now;
				}

				/// <summary>
				/// Wraps an existing dictionary without adding default entries; the appearance is
				/// read before the actions, and subclasses can override both steps because the
				/// calls are virtual.
				/// </summary>
				internal PdfAnnotation(PdfCosDictionary cosDictionary)
				{
						this.cosDictionary = cosDictionary;

						annotationType = PdfAnnotationType.Unknown;

						doubleBuffer = new double[32];

						SortComponent();

						ReplaceForm();
				}

				#endregion Constructors

				#region Public properties

				/// <summary>
				/// Gets type of the Pdf annotation. Type is one of values defined in the PdfAnnotationType enumeration.
				/// </summary>
				public PdfAnnotationType Type
				{
						get
						{
								return annotationType;
						}
				}

				/// <summary>
				/// Lets internal code swap the underlying dictionary; cached actions and the
				/// appearance are not reloaded when it changes.
				/// </summary>
				internal PdfCosDictionary CosDict
				{
						get
						{
								return cosDictionary;
						}
						set
						{
								cosDictionary = value;
						}
				}

				public PdfCosDictionary CosDictionary
				{
						get
						{
								return cosDictionary;
						}
				}

				public PdfAction MouseEnter
				{
						get
						{
								return childWindow;
						}
						set
						{
								childWindow = value;
								// A null action removes /E from /AA, and OpenNode drops /AA
								// entirely once it is empty.
								OpenNode("/E", childWindow);
						}
				}

				public PdfAction MouseLeave
				{
						get
						{
								return optionsMap;
						}
						set
						{
								optionsMap = value;
								OpenNode("/X", optionsMap);
						}
				}

				public PdfAction MouseDown
				{
						get
						{
								return fontInitialized;
						}
						set
						{
								fontInitialized = value;
								OpenNode("/D", fontInitialized);
						}
				}

				public PdfAction MouseUp
				{
						get
						{
								return currentHandler;
						}
						set
						{
								currentHandler = value;
								OpenNode("/U", currentHandler);
								// Removes any plain /A action, because ReplaceForm loads /A into
								// the same field as /U; this keeps the MouseUp value as the only
								// source for that event.
								cosDictionary[PdfNames.A] = null;
						}
				}

				public PdfAction PageOpen
				{
						get
						{
								return logToken;
						}
						set
						{
								logToken = value;
								OpenNode("/PO", logToken);
						}
				}

				public PdfAction PageClose
				{
						get
						{
								return keywordsCount;
						}
						set
						{
								keywordsCount = value;
								OpenNode("/PC", keywordsCount);
						}
				}

				public PdfAction PageVisible
				{
						get
						{
								return valuesHandle;
						}
						set
						{
								valuesHandle = value;
								OpenNode("/PV", valuesHandle);
						}
				}

				public PdfAction PageInvisible
				{
						get
						{
								return activeValues;
						}
						set
						{
								activeValues = value;
								OpenNode("/PI", activeValues);
						}
				}

				/// <summary>
				/// Gets or sets page, that that annotation belongs to.
				/// </summary>
				public PdfPage Page
				{
						get
						{
								return page;
						}
						// Assigning a page turns the cached visual rectangle into page coordinates
						// in /Rect, so the rectangle set before placement ends up positioned on
						// that page.
						internal set
						{
								page = value;

								if (page != null)
								{
										if (visualRectangle != null)
										{
												Rectangle = PageHelper.VisualToPage(visualRectangle, page);
										}

										// Takes over the page rotation only when the annotation
										// has none of its own and the dictionary has no /P entry;
										// a page at 90 degrees with an unrotated annotation sets
										// Rotation to 90.
										if (Rotation == 0 && page.Rotation != 0 && cosDictionary["/P"] == null)
										{
												Rotation = page.Rotation;
										}
								}
						}
				}

				/// <summary>
				/// Gets or sets the rotation of the annotation, in degrees.
				/// </summary>
				/// <remarks>
				/// Valid values are 0, 90, 180, and 270. The default is 0.
				/// </remarks>
				public virtual int Rotation
				{
						get
						{
								// A missing /Rotate reads as 0; negative values are shifted into
								// the positive range, so -90 becomes 270.
								int rotation = cosDictionary.GetKeyValueAsInteger("/Rotate", 0);
								if (rotation < 0)
								{
										rotation = 360 + rotation;
								}
								return rotation;
						}
						set
						{
								// Only the four right angles are accepted; any other value,
								// including 360 or -90, throws and leaves /Rotate unchanged.
								switch (value)
								{
										case 0:
										case 90:
										case 180:
										case 270:
												cosDictionary[PdfNames.Rotate] = new PdfCosNumber(value);
												if (appearance != null)
												{
														// Keeps the wrapped appearance in step with the new
														// rotation.
														appearance.FormatClient = value;
												}
												break;
										default:
												throw new ArgumentOutOfRangeException("Rotation");
								}
						}
				}

				/// <summary>
				/// Gets or sets unique, internal identifier.
				/// </summary>
				public string ID
				{
						get
						{
								// Returns an empty string when /NM is absent; setting null removes
								// the entry.
								return cosDictionary.GetKeyValueAsString(PdfNames.NM, "");
						}
						set
						{
								if (value != null)
								{
										cosDictionary[PdfNames.NM] = new PdfCosString(value);
								}
								else
								{
										cosDictionary[PdfNames.NM] = null;
								}
						}
				}

				/// <summary>
				/// Gets or sets text associated with this annotation
				/// </summary>
				public virtual string Contents
				{
						get
						{
								return cosDictionary.GetKeyValueAsString("/Contents", "");
						}
						set
						{
								// Writes only when the text differs from the stored value, so
								// setting the same text again adds no /Contents entry.
								if (value != Contents)
								{
										cosDictionary[PdfNames.Contents] = new PdfCosString(value);
								}
						}
				}

				/// <summary>
				/// Gets or sets the date and time the annotation was created.
				/// </summary>
				public DateTime CreationDate
				{
						get
						{
								string dateValue = cosDictionary.GetKeyValueAsString("/CreationDate", "");
								return PdfStringHelper.ParsePdfDate(dateValue);
						}
						set
						{
								// Compares against the date parsed from /CreationDate and writes
								// only on a change; ModifiedDate follows the same pattern for /M.
								if (value != CreationDate)
								{
										cosDictionary[PdfNames.CreationDate] = new PdfCosString(PdfStringHelper.ToPdfDate(value));
								}
						}
				}

				public DateTime ModifiedDate
				{
						get
						{
								string dateValue = cosDictionary.GetKeyValueAsString("/M", "");
								return PdfStringHelper.ParsePdfDate(dateValue);
						}
						set
						{
								if (value != ModifiedDate)
								{
										cosDictionary[PdfNames.M] = new PdfCosString(PdfStringHelper.ToPdfDate(value));
								}
						}
				}

				public bool Invisible
				{
						get
						{
								// The flag properties each test one bit of the /F integer:
								// Invisible 1, Hidden 2, Print 4, NoZoom 8, NoRotate 16, NoView
								// 32, ReadOnly 64, Locked 128, ToggleNoView 256, LockedContents
								// 512.
								return ExtractFlag(1);
						}
						set
						{
								ModifyFlag(1, value);
						}
				}

				public bool Hidden
				{
						get
						{
								return ExtractFlag(2);
						}
						set
						{
								ModifyFlag(2, value);
						}
				}

				/// <summary>
				/// Gets or sets the printing flag.
				/// </summary>
				/// <remarks>
				/// When this flag is set, the annotation will be printed when the page is printed.
				/// </remarks>
				public bool Print
				{
						get
						{
								return ExtractFlag(4);
						}
						set
						{
								ModifyFlag(4, value);
						}
				}

				public bool NoZoom
				{
						get
						{
								return ExtractFlag(8);
						}
						set
						{
								ModifyFlag(8, value);
						}
				}

				public bool NoRotate
				{
						get
						{
								return ExtractFlag(16);
						}
						set
						{
								ModifyFlag(16, value);
						}
				}

				public bool NoView
				{
						get
						{
								return ExtractFlag(32);
						}
						set
						{
								ModifyFlag(32, value);
						}
				}

				public bool ReadOnly
				{
						get
						{
								return ExtractFlag(64);
						}
						set
						{
								ModifyFlag(64, value);
						}
				}

				public bool Locked
				{
						get
						{
								return ExtractFlag(128);
						}
						set
						{
								ModifyFlag(128, value);
						}
				}

				public bool ToggleNoView
				{
						get
						{
								return ExtractFlag(256);
						}
						set
						{
								ModifyFlag(256, value);
						}
				}

				public bool LockedContents
				{
						get
						{
								return ExtractFlag(512);
						}
						set
						{
								ModifyFlag(512, value);
						}
				}

				/// <summary>
				///Gets annotation rectangle in the page default coordinate system.
				/// </summary>
				internal virtual PdfStandardRectangle Rectangle
				{
						get
						{
								// Returns null when /Rect is missing or is not an array; otherwise
								// it builds a new rectangle object from the array each time it is
								// read.
								PdfStandardRectangle rectangle = null;
								PdfCosArray rect = cosDictionary[PdfNames.Rect] as PdfCosArray;
								if (rect != null)
								{
										rectangle = new PdfStandardRectangle(rect);
								}
								return rectangle;
						}
						set
						{
								// Setting null throws, so /Rect can only be replaced, never
								// removed, through this property.
								if (value == null)
								{
										throw new ArgumentNullException("PdfRectangle", "The annotation rectangle cannot be null.");
								}

								// Swaps corners in place on the passed object so that the
								// lower-left corner is below and left of the upper-right; LLX 300
								// with URX 100 is stored as 100 and 300, and the caller's object
								// is changed too.
								if (value.LLX > value.URX)
								{
										double t = value.LLX;
										value.LLX = value.URX;
										value.URX = t;
								}

								if (value.LLY > value.URY)
								{
										double t = value.LLY;
										value.LLY = value.URY;
										value.URY = t;
								}

								cosDictionary[PdfNames.Rect] = value.CosArray;
						}
				}

				/// <summary>
				/// Gets or sets visual annotation rectangle.
				/// </summary>
				public virtual PdfVisualRectangle VisualRectangle
				{
						get
						{
								// Before a page is assigned, the cached value is returned as it
								// was set; afterwards, the value is recomputed from /Rect and the
								// page on every read.
								if (page == null)
								{
										return visualRectangle;
								}

								return PageHelper.PageToVisual(Rectangle, Page);
						}
						set
						{
								visualRectangle = value;
								// Without a page only the cache changes; the Page setter converts
								// it later.
								if (page != null)
								{
										Rectangle = PageHelper.VisualToPage(value, page);
								}
						}
				}

				/// <summary>
				/// Gets and sets the normal appearance.
				/// </summary>
				public virtual PdfAnnotationAppearance NormalAppearance
				{
						get
						{
								return appearance;
						}
						set
						{
								// Assigning the same object again does nothing; a new appearance
								// replaces the whole /AP dictionary with one holding only /N, so
								// any /R or /D entries are dropped.
								if (appearance != value)
								{
										appearance = value;

										if (appearance != null)
										{
												PdfCosDictionary apDict = new PdfCosDictionary();

												apDict[PdfNames.N] = appearance.ContentStreamContainer;

												cosDictionary[PdfNames.AP] = apDict;

												isStandardAppearance = false;
										}
										else
										{
												// Clearing the appearance removes /AP but leaves
												// isStandardAppearance as it was.
												cosDictionary[PdfNames.AP] = null;
										}
								}
						}
				}

				#endregion Public properties

				#region Public virtual methods

				/// <summary>
				/// Needs Page to be set and the page /Contents to be an array. It reuses the page
				/// content stream tagged as the annotations layer, creating one if none exists,
				/// draws this annotation's appearance into it, and then removes the annotation from
				/// the page.
				/// </summary>
				public virtual void Flatten()
				{
						PdfCosStream cosStream = null;
						bool addStreamToContents = true;

						var contents = Page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;

						// If several streams carry the tag, the last one found is used.
						for (int i = 0; i < contents.Length; i++)
						{
								var contentsItemStream = contents[i] as PdfCosStream;

								if (contentsItemStream.GetKeyValueAsString("/XFSPDF:Type", "") == "/AnnotationsLayer")
								{
										cosStream = contentsItemStream;
										addStreamToContents = false;
								}
						}

						if (cosStream == null)
						{
								cosStream = new PdfCosStream();
								cosStream["/XFSPDF:Type"] = new PdfCosName("/AnnotationsLayer");
								cosStream.InternalStream = new PdfBlockStream();
						}

						CopyView(cosStream.InternalStream);

						Page.Annotations.Remove(this);

						// A reused stream is already in /Contents; only a newly created layer is
						// appended, so repeated flattening shares one stream.
						if (addStreamToContents)
						{
								contents.Add(cosStream);
						}
				}

				#endregion Public virtual methods

				#region Static internal methods

				/// <summary>
				///	Creates specific annotation class from Cos dictionary.
				/// </summary>
				internal static PdfAnnotation CreateAnnotation(PdfCosDictionary cosDictionary)
				{
						PdfAnnotation annotation = null;

						// A missing /Subtype reads as an empty string and falls through to the
						// base class.
						string subtypeValue = cosDictionary.GetKeyValueAsString("/Subtype", "");

						if (subtypeValue == "/Text")
						{
								annotation = new PdfTextAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Stamp")
						{
								annotation = new PdfRubberStampAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/FileAttachment")
						{
								annotation = new PdfFileAttachmentAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Circle")
						{
								annotation = new PdfCircleAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Square")
						{
								annotation = new PdfSquareAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Ink")
						{
								annotation = new PdfInkAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Line")
						{
								annotation = new PdfLineAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Link")
						{
								annotation = new PdfLinkAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Highlight")
						{
								// The four text markup subtypes Highlight, Underline, StrikeOut
								// and Squiggly all map to the same class.
								annotation = new PdfTextMarkupAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Underline")
						{
								annotation = new PdfTextMarkupAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/StrikeOut")
						{
								annotation = new PdfTextMarkupAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Squiggly")
						{
								annotation = new PdfTextMarkupAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/FreeText")
						{
								annotation = new PdfFreeTextAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Screen")
						{
								annotation = new PdfScreenAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Sound")
						{
								annotation = new PdfSoundAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/RichMedia")
						{
								annotation = new PdfRichMediaAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Polygon")
						{
								annotation = new PdfPolygonAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/PolyLine")
						{
								annotation = new PdfPolylineAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/3D")
						{
								annotation = new Pdf3DAnnotation(cosDictionary);
						}
						else if (subtypeValue == "/Redact")
						{
								annotation = new PdfRedactionAnnotation(cosDictionary);
						}
						else
						{
								// Unrecognised subtypes still load as a plain annotation, so
								// flags, actions and appearance remain available.
								annotation = new PdfAnnotation(cosDictionary);
						}

						return annotation;
				}

				#endregion Static internal methods

				#region Internal virtual methods

				/// <summary>
				/// Returns the stream used to draw the annotation, or null. When /AP is absent it
				/// asks CreateAppearance to build one and then reads it again. If /AS names a state
				/// and /N is a dictionary, the entry for that state is taken; the result is null
				/// unless the chosen entry is a stream.
				/// </summary>
				internal virtual PdfCosStream CreateNormalAppearance()
				{
						PdfCosStream normalAppearance = null;

						var apCosDict = cosDictionary[PdfNames.AP] as PdfCosDictionary;
						if (apCosDict == null)
						{
								CreateAppearance();
								apCosDict = cosDictionary[PdfNames.AP] as PdfCosDictionary;
						}

						if (apCosDict != null)
						{
								var nCosDict = apCosDict[PdfNames.N] as PdfCosDictionary;
								var asValue = cosDictionary.GetKeyValueAsString("/AS", "");
								if (asValue != "" && nCosDict != null)
								{
										nCosDict = nCosDict[asValue] as PdfCosDictionary;
								}
								normalAppearance = nCosDict as PdfCosStream;
						}

						return normalAppearance;
				}

				/// <summary>
				/// Empty here, so for a base annotation with no /AP, CreateNormalAppearance returns
				/// null.
				/// </summary>
				internal virtual void CreateAppearance()
				{
				}

				/// <summary>
				/// Wraps an existing /AP /N stream and clears its IsDirty flag, so loading the
				/// appearance does not leave it marked as changed. An /N that is a dictionary of
				/// states is not wrapped.
				/// </summary>
				internal virtual void SortComponent()
				{
						var apCosDict = cosDictionary[PdfNames.AP] as PdfCosDictionary;
						if (apCosDict != null)
						{
								var normalAppearance = apCosDict[PdfNames.N] as PdfCosStream;

								if (normalAppearance != null)
								{
										appearance = new PdfAnnotationAppearance(normalAppearance);

										normalAppearance.IsDirty = false;
								}
						}
				}

				/// <summary>
				/// Fills the cached action fields from /AA. /A is read last, so when both /A and
				/// /AA /U exist, /A overwrites the MouseUp value.
				/// </summary>
				internal virtual void ReplaceForm()
				{
						var aaDictionary = cosDictionary[PdfNames.AA] as PdfCosDictionary;
						if (aaDictionary != null)
						{
								InitAdditionalAction(aaDictionary, "/E", ref childWindow);
								InitAdditionalAction(aaDictionary, "/X", ref optionsMap);
								InitAdditionalAction(aaDictionary, "/D", ref fontInitialized);
								InitAdditionalAction(aaDictionary, "/U", ref currentHandler);
								InitAdditionalAction(aaDictionary, "/PO", ref logToken);
								InitAdditionalAction(aaDictionary, "/PC", ref keywordsCount);
								InitAdditionalAction(aaDictionary, "/PV", ref valuesHandle);
								InitAdditionalAction(aaDictionary, "/PI", ref activeValues);
						}

						var aDictionary = cosDictionary[PdfNames.A] as PdfCosDictionary;
						if (aDictionary != null)
						{
								currentHandler = PdfAction.CreateAction(aDictionary);
						}
				}

				#endregion Internal virtual methods

				#region Protected methods

				/// <summary>
				/// Leaves the passed field unchanged when the key is missing or is not a
				/// dictionary.
				/// </summary>
				protected void InitAdditionalAction(PdfCosDictionary aaDictionary, string actionKey, ref PdfAction action)
				{
						var actionDictionary = aaDictionary[actionKey] as PdfCosDictionary;
						if (actionDictionary != null)
						{
								action = PdfAction.CreateAction(actionDictionary);
						}
				}

				#endregion Protected methods

				#region Internal methods

				/// <summary>
				/// A non-null action is stored under cosKey in /AA, which is created on first use;
				/// null removes the key and also removes /AA when nothing is left in it.
				/// </summary>
				internal void OpenNode(string cosKey, PdfAction action)
				{
						if (action != null)
						{
								var aa = cosDictionary[PdfNames.AA] as PdfCosDictionary;
								if (aa == null)
								{
										aa = new PdfCosDictionary();
										cosDictionary[PdfNames.AA] = aa;
								}

								aa[cosKey] = action.CosAction;
						}
						else
						{
								var aa = cosDictionary[PdfNames.AA] as PdfCosDictionary;
								if (aa != null)
								{
										aa[cosKey] = null;
										if (aa.Count == 0)
										{
												cosDictionary[PdfNames.AA] = null;
										}
								}
						}
				}

				/// <summary>
				/// Appends drawing commands that paint the normal appearance inside /Rect. With
				/// /Rect from (100,200) to (300,250), so width 200 and height 50, and a BBox of 0 0
				/// 100 25 with no Matrix, the scale is 2 by 2 and the translation is 100,200.
				/// Nothing is written when no appearance exists or the rectangle has no area.
				/// </summary>
				internal void CopyView(Stream destStream)
				{
						PdfStandardRectangle rect = Rectangle;

						var minX = Math.Min(rect.LLX, rect.URX);
						var minY = Math.Min(rect.LLY, rect.URY);
						var fieldWidth = rect.Width;
						var fieldHeight = rect.Height;

						var normalCosStream = CreateNormalAppearance();

						if (normalCosStream != null && fieldWidth > 0 && fieldHeight > 0)
						{
								double[] matrix = null;
								PdfMatrix pdfMatrix = new PdfMatrix();
								var bboxMatrixValue = normalCosStream[PdfNames.Matrix] as PdfCosArray;
								if (bboxMatrixValue != null)
								{
										matrix = bboxMatrixValue.ReadArrayData();
										// The appearance /Matrix maps the BBox before it is
										// scaled, so a rotated or scaled form is fitted by its
										// transformed bounds.
										pdfMatrix = new PdfMatrix(matrix[0], matrix[1], matrix[2], matrix[3], matrix[4], matrix[5]);
								}

								var bboxValue = normalCosStream[PdfNames.BBox] as PdfCosArray;
								if (bboxValue == null)
								{
										// A missing BBox is filled in on the stream itself as the
										// unit square.
										bboxValue = new PdfCosArray(new double[] { 0, 0, 1, 1 });
										normalCosStream[PdfNames.BBox] = bboxValue;
								}

								double[] currentBBox = bboxValue.ReadArrayData();
								currentBBox = pdfMatrix.TransformRectangle(currentBBox[0], currentBBox[1], currentBBox[2], currentBBox[3]);

								// A BBox with zero width or height gives a scale of 0 on that axis
								// instead of dividing by zero.
								var scaleX = currentBBox[2] == currentBBox[0] ? 0 : fieldWidth / (currentBBox[2] - currentBBox[0]);
								var scaleY = currentBBox[3] == currentBBox[1] ? 0 : fieldHeight / (currentBBox[3] - currentBBox[1]);

								//apply offset: d = x - scale * left
								var translationX = minX - scaleX * currentBBox[0];
								var translationY = minY - scaleY * currentBBox[1];

								// Writes at the end so earlier flattened annotations in the same
								// layer are kept.
								destStream.Seek(0, SeekOrigin.End);

								//Append content to the annotation layer.
								PdfSyntaxWriter.WriteText(destStream, " q\n");
								PdfSyntaxWriter.WriteReals(destStream, new double[] { minX, minY, fieldWidth, fieldHeight });
								PdfSyntaxWriter.WriteText(destStream, " re W n\n");
								PdfSyntaxWriter.WriteReals(destStream, new double[] { scaleX, 0, 0, scaleY, translationX, translationY });
								PdfSyntaxWriter.WriteText(destStream, " cm\n");
								// A new GUID name each call keeps entries in the page XObject
								// resources from overwriting one another.
								string xobjectName = "/" + Guid.NewGuid().ToString().ToUpper();
								PdfSyntaxWriter.WriteText(destStream, xobjectName + " Do\n");
								PdfSyntaxWriter.WriteText(destStream, " Q\n");
								//eof Append content to the annotation layer.

								var pageResourcesDictionary = Page.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
								if (pageResourcesDictionary == null)
								{
										pageResourcesDictionary = new PdfCosDictionary();
										Page.ContentStreamContainer[PdfNames.Resources] = pageResourcesDictionary;
								}

								var pageXobjectDictionary = pageResourcesDictionary[PdfNames.XObject] as PdfCosDictionary;
								if (pageXobjectDictionary == null)
								{
										pageXobjectDictionary = new PdfCosDictionary();
										pageResourcesDictionary[PdfNames.XObject] = pageXobjectDictionary;
								}

								// Registers the appearance under the name used by Do; the page
								// /Resources and /XObject dictionaries are created when they are
								// absent.
								pageXobjectDictionary[xobjectName] = normalCosStream;
						}
				}

				/// <summary>
				/// Walks each AP entry (N, R, D) and passes its resources, or those of its state
				/// streams, to PageHelper.
				/// </summary>
				internal void CleanField()
				{
						// Each /AP entry that is a dictionary is passed to CleanStore, which
						// handles both a single form stream and a dictionary of state streams.
						var apCosDict = cosDictionary[PdfNames.AP] as PdfCosDictionary;
						if (apCosDict != null)
						{
								foreach (var key in apCosDict.Keys)
								{
										var formCosName = PdfNames.GetMatchingName(key);
										var formCosDict = apCosDict[formCosName] as PdfCosDictionary;
										if (formCosDict != null)
										{
												CleanStore(formCosDict);
										}
								}
						}
				}

				/// <summary>
				/// Builds a form matrix for the annotation rotation using the /Rect size; at 90
				/// degrees with width 50, the point (0,0) maps to (50,0). Rotation 0 keeps the
				/// identity matrix.
				/// </summary>
				internal PdfCosArray CreateMatrix()
				{
						var matrix = new PdfCosArray(new double[] { 1, 0, 0, 1, 0, 0 });

						int rotation = Rotation;
						switch (rotation)
						{
								case 90:
								case -270:
										matrix = new PdfCosArray(new double[] { 0, 1, -1, 0, Rectangle.Width, 0 });
										break;
								case 180:
								case -180:
										matrix = new PdfCosArray(new double[] { -1, 0, 0, -1, Rectangle.Width, Rectangle.Height });
										break;
								case 270:
								case -90:
										matrix = new PdfCosArray(new double[] { 0, -1, 1, 0, 0, Rectangle.Height });
										break;
						}

						return matrix;
				}

				#endregion Internal methods

				#region Private methods

				/// <summary>
				/// A /Form subtype marks a single appearance stream, whose resources go to
				/// EmbedFontSubsets. Anything else is treated as a dictionary of appearance states,
				/// and each state's resources are passed on.
				/// </summary>
				private void CleanStore(PdfCosDictionary cosDictionary)
				{
						var subtypeValue = cosDictionary.GetKeyValueAsString(PdfNames.Subtype, "");
						if (subtypeValue == "/Form")
						{
								var resources = cosDictionary[PdfNames.Resources] as PdfCosDictionary;
								if (resources != null)
								{
										PageHelper.EmbedFontSubsets(resources);
								}
						}
						else
						{
								foreach (var key in cosDictionary.Keys)
								{
										var formCosName = PdfNames.GetMatchingName(key);
										var formCosDict = cosDictionary[formCosName] as PdfCosDictionary;
										if (formCosDict != null)
										{
												var formResources = formCosDict[PdfNames.Resources] as PdfCosDictionary;
												if (formResources != null)
												{
														PageHelper.EmbedFontSubsets(formResources);
												}
										}
								}
						}
				}

				private bool ExtractFlag(int flag)
				{
						int currentFlag = 0;
						PdfCosNumber flagValue = cosDictionary[PdfNames.F] as PdfCosNumber;
						if (flagValue != null)
						{
								// A missing or non-numeric /F counts as no flags set.
								currentFlag = (int)flagValue.Value;
						}
						// Requires every bit of the mask to be set; each property passes a single
						// bit.
						bool flagStatus = ((currentFlag & flag) == flag);
						return flagStatus;
				}

				/// <summary>
				/// Sets or clears one bit of /F, creating the entry when it is absent; with /F of
				/// 4, setting Hidden gives 6, and then clearing Print gives 2.
				/// </summary>
				internal void ModifyFlag(int flag, bool value)
				{
						PdfCosNumber flagValue = cosDictionary[PdfNames.F] as PdfCosNumber;
						if (flagValue == null)
						{
								flagValue = new PdfCosNumber();
								cosDictionary[PdfNames.F] = flagValue;
						}

						int currentFlag = (int)flagValue.Value;

						if (value)
						{
								currentFlag |= flag;
						}
						else
						{
								currentFlag &= ~flag;
						}

						flagValue.Value = currentFlag;
				}

				#endregion Private methods
		}
}
