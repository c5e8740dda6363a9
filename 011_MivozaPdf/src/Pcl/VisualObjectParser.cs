using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Imaging;

namespace Mivoza.Pdf.Pcl
{
	/// <summary>
	/// Represents content stream parser that extracts content.
	/// </summary>
	internal class VisualObjectParser : PdfContentParser
	{
		#region Private Fields

		private StyledTextFragmentParser m_textContentStreamParser;
		private List<PdfPathItem> m_activePath;
		private List<PdfVisualObject> m_pageVisualObjects; 
		private List<PdfCosStream> m_activeForms;
		
		#endregion

		#region Internal Constructors

		internal VisualObjectParser()
			: this(new PdfGraphicsState())
		{
		}

		internal VisualObjectParser(PdfGraphicsState initialGraphicsState)
			: base(initialGraphicsState)
		{
			m_pageVisualObjects = new List<PdfVisualObject>();
			m_textContentStreamParser = new StyledTextFragmentParser(initialGraphicsState);
			m_activePath = new List<PdfPathItem>();
			m_activeForms = new List<PdfCosStream>();
		} 

		#endregion

		#region Internal Properties

		internal List<PdfVisualObject> ExtractBitmap
		{
			get
			{
				return m_pageVisualObjects;
			}
		}

		#endregion

		#region Public Methods

		public override void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
		{
			PcitureList page = this.context as PcitureList;

			m_textContentStreamParser.Context = page;

			PdfGraphicsState graphicsState = this.graphicsState.Peek();

			if (op == PdfContentStreamOperatorType.SaveGraphicsState)
			{
				// The pushed copy becomes the state that later operators modify, so a matching
				// restore drops every change made since the save.
				this.graphicsState.Push(new PdfGraphicsState(graphicsState));
				return;
			}
			if (op == PdfContentStreamOperatorType.RestoreGraphicsState)
			{
				this.graphicsState.Pop();
				return;
			}

			if (op == PdfContentStreamOperatorType.SetGraphicsState)
			{
				PdfCosName gsName = objectOperands[0] as PdfCosName;
				graphicsState.ExtGStateName = gsName.Value;

				// The ExtGState is looked up in the resources currently set on the page context,
				// which a form XObject temporarily swaps for its own stream, so names resolve
				// against the form while it is parsed.
				PdfCosDictionary gsDictionary = FindExtGStateInResources((context as PcitureList).OrderContext, gsName);
				if (gsDictionary != null)
				{
					// Missing ca or CA keys fall back to the current alpha, so an ExtGState that
					// sets only one of them leaves the other unchanged.
					graphicsState.FillAlpha = gsDictionary.GetKeyValueAsNumber(PdfNames.ca, graphicsState.FillAlpha);
					graphicsState.StrokeAlpha = gsDictionary.GetKeyValueAsNumber(PdfNames.CA, graphicsState.StrokeAlpha);

					try
					{
						// The blend mode name keeps its leading slash, so it is stripped before
						// Enum.Parse; an unknown or malformed name throws and leaves the previous
						// blend mode in place.
						string blend = gsDictionary.GetKeyValueAsString(PdfNames.BM, "/Normal");
						graphicsState.BlendMode = (PdfBlendMode)System.Enum.Parse(typeof(PdfBlendMode), blend.Substring(1), true);
					}
					catch
					{
					}
				}
			}
			else if (op == PdfContentStreamOperatorType.ConcatenateMatrix)
			{
				HandleConcatenateMatrix(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetLineWidth)
			{
				HandleSetLineWidth(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetLineCap)
			{
				HandleSetLineCap(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetLineJoin)
			{
				HandleSetLineJoin(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetLineDashPattern)
			{
				HandleSetLineDashPattern(graphicsState, doubleOperands, objectOperands);
			}
			else if (op == PdfContentStreamOperatorType.MoveTo || op == PdfContentStreamOperatorType.LineTo)
			{
				PdfPathItem item = new PdfPathItem(op == PdfContentStreamOperatorType.MoveTo ? PdfPathItemType.MoveTo : PdfPathItemType.LineTo);
				// Operand index 0 is not read here; coordinates start at index 1, and every path
				// case below follows the same layout.
				item.Points = new PdfPoint[] { new PdfPoint(doubleOperands[1], doubleOperands[2]) };
				m_activePath.Add(item);
			}
			else if (op == PdfContentStreamOperatorType.CCurveTo)
			{
				PdfPathItem item = new PdfPathItem(PdfPathItemType.CCurveTo);
				item.Points = new PdfPoint[] { new PdfPoint(doubleOperands[1], doubleOperands[2]),
					                           new PdfPoint(doubleOperands[3], doubleOperands[4]),
											   new PdfPoint(doubleOperands[5], doubleOperands[6])};
				m_activePath.Add(item);
			}
			else if (op == PdfContentStreamOperatorType.VCurveTo || op == PdfContentStreamOperatorType.YCurveTo)
			{
				PdfPathItem item = new PdfPathItem(op == PdfContentStreamOperatorType.VCurveTo ? PdfPathItemType.VCurveTo : PdfPathItemType.YCurveTo);
				item.Points = new PdfPoint[] { new PdfPoint(doubleOperands[1], doubleOperands[2]),
					                           new PdfPoint(doubleOperands[3], doubleOperands[4]) };
				m_activePath.Add(item);
			}
			else if (op == PdfContentStreamOperatorType.Rectangle)
			{
				PdfPathItem item = new PdfPathItem(PdfPathItemType.Rectangle);
				// The rectangle is stored as two opposite corners: x,y and x+width,y+height. For
				// operands 10, 20, 30, 40 the points are (10,20) and (40,60).
				item.Points = new PdfPoint[] { new PdfPoint(doubleOperands[1], doubleOperands[2]),
					                           new PdfPoint(doubleOperands[1] + doubleOperands[3], doubleOperands[2] + doubleOperands[4]) };
				m_activePath.Add(item);
			}
			else if (op == PdfContentStreamOperatorType.CloseSubpath)
			{
				PdfPathItem item = new PdfPathItem(PdfPathItemType.CloseSubpath);
				m_activePath.Add(item);
			}
			else if (op == PdfContentStreamOperatorType.Stroke)
			{
				// *** lets stroke :)
				StrokePath(graphicsState);
			}
			else if (op == PdfContentStreamOperatorType.CloseStroke)
			{
				// *** close subpath
				PdfPathItem item = new PdfPathItem(PdfPathItemType.CloseSubpath);
				m_activePath.Add(item);

				// *** lets stroke
				StrokePath(graphicsState);
			}
			else if (op == PdfContentStreamOperatorType.FillNonZero ||
				     op == PdfContentStreamOperatorType.FillNonZero2 ||
					 op == PdfContentStreamOperatorType.FillOddEven)
			{
				FillPath(graphicsState, op);
			}
			else if (op == PdfContentStreamOperatorType.FillNonZeroStroke || op == PdfContentStreamOperatorType.FillEvenOddStroke)
			{
				FillStrokePath(graphicsState, op);
			}
			else if (op == PdfContentStreamOperatorType.CloseFillNonZeroStroke || op == PdfContentStreamOperatorType.CloseFillEvenOddStroke)
			{
				PdfPathItem item = new PdfPathItem(PdfPathItemType.CloseSubpath);
				m_activePath.Add(item);

				FillStrokePath(graphicsState, op);
			}
			else if (op == PdfContentStreamOperatorType.EndPath)
			{
				// *** lets connect :)
				FinishPath(graphicsState);
			}
			else if (op == PdfContentStreamOperatorType.SetClipNonZero || op == PdfContentStreamOperatorType.SetClipEvenOdd)
			{
				ClipPath(graphicsState, op);
			}
			else if (op == PdfContentStreamOperatorType.DisplayXObject) // Do
			{
				PdfCosName xObjectName = objectOperands[0] as PdfCosName;

				PdfCosStream xObjectStream = FindXObjectInResources(page.OrderContext, xObjectName);

				if (xObjectStream != null)
				{
					string xObjectSubtype = xObjectStream.GetKeyValueAsString("/Subtype", "");

					if (xObjectSubtype == "/Image")
					{
						// *** Image xObject

						PdfVisualImage pdfImage = page.GenerateTemplate ? PdfImageDecoder.Decode(xObjectStream, false, true, null) : new PdfVisualImage();
						pdfImage.ImageID = xObjectName.Value;

						// *** Transform image corners using current transformation matrix.
						PdfPoint[] corners = new PdfPoint[] 
						{
							new PdfPoint(0, 0),
							new PdfPoint(1, 0),
							new PdfPoint(1, 1),
							new PdfPoint(0, 1)
						};

						graphicsState.CTM.TransformPoints(corners);

						pdfImage.ImageCorners = corners;

						pdfImage.Width = xObjectStream.GetKeyValueAsInteger(PdfNames.Width, 0);
						pdfImage.Height = xObjectStream.GetKeyValueAsInteger(PdfNames.Height, 0);

						if (pdfImage.DisplayWidth != 0)
						{
							// DPI is pixels per inch with 72 units to an inch: 300 pixels drawn
							// over 72 units gives 300 DPI. The zero checks guard against dividing
							// by an empty display size.
							pdfImage.DpiX = (pdfImage.Width * 72) / pdfImage.DisplayWidth;
						}

						if (pdfImage.DisplayHeight != 0)
						{
							pdfImage.DpiY = (pdfImage.Height * 72) / pdfImage.DisplayHeight;
						}

						pdfImage.BitsPerComponent = xObjectStream.GetKeyValueAsInteger(PdfNames.BitsPerComponent, 0);

						// *** If image stream contain color space definition read it
						if (xObjectStream[PdfNames.ColorSpace] != null)
						{
							pdfImage.ColorSpace = PdfColorSpace.CreateFromCosColorSpace(xObjectStream[PdfNames.ColorSpace]);
						}

						PdfVisualObject imgVisualObject = new PdfImageVisualObject(pdfImage);
						imgVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

						imgVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
						imgVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

						imgVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
						imgVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

						imgVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;
						
						m_pageVisualObjects.Add(imgVisualObject);
					}
					else if (xObjectSubtype == "/Form" && !m_activeForms.Contains(xObjectStream))
					{
						// *** Form xObject

						// *** if stream contains matrix then multiply CTM matrix by the xObject matrix
						// *** content stream of xObject will be evaluated with this new matrix
						PdfCosArray xObjectMatrix = xObjectStream[PdfNames.Matrix] as PdfCosArray;
						if (xObjectMatrix != null)
						{
							PdfMatrix xObjectMtx = new PdfMatrix(xObjectMatrix.ReadArrayData());
							// The state is copied before the form matrix is applied so the
							// caller's CTM stays untouched once the form is done.
							graphicsState = new PdfGraphicsState(graphicsState);
							graphicsState.CTM.Multiply(xObjectMtx);
						}

						VisualObjectParser formParser = new VisualObjectParser(graphicsState);

						// Parent is set to the current resources so lookups inside the form can
						// reach the enclosing resources; it is cleared again after parsing.
						xObjectStream[PdfNames.Parent] = (PdfCosObject)page.OrderContext;

						PdfCosDictionary prevRes = page.OrderContext;
						page.OrderContext = xObjectStream;

						formParser.Context = page;
						// The child parser shares this list rather than getting its own, so the
						// recursion check sees every form open on the current chain.
						formParser.m_activeForms = m_activeForms;

						m_activeForms.Add(xObjectStream);
						// Removal sits in finally so the form leaves the active list even if
						// parsing it throws, otherwise later uses of the same form would be
						// skipped.
						try
						{
							formParser.ParseContent(xObjectStream.DecodedStream, true, true);
						}
						finally
						{
							m_activeForms.Remove(xObjectStream);
						}

						xObjectStream[PdfNames.Parent] = null;

						// Restored only after parsing, because the child parser shares the same
						// page context object and reads its resources from it.
						page.OrderContext = prevRes;

						// Without the ToggleImage flag the form is flattened and its items join
						// this page list directly; with it they are wrapped in one form item.
						if (page.ToggleImage == false)
						{
							for (int i = 0; i < formParser.ExtractBitmap.Count; i++)
							{
								m_pageVisualObjects.Add(formParser.ExtractBitmap[i]);
							}
						}
						else
						{
							// *** Create form xObject boundary box

							PdfPoint[] corners = null;

							double minX = 0;
							double minY = 0;
							double maxX = 0;
							double maxY = 0;

							PdfCosArray xObjectBBox = xObjectStream[PdfNames.BBox] as PdfCosArray;

							// With no BBox the corners stay null and Width and Height are both
							// zero.
							if (xObjectBBox != null)
							{
								double[] bbox = xObjectBBox.ReadArrayData();

								// Min and max are taken because the BBox corners may be given in
								// either order; with bbox 100,50,0,0 the box is 0,0 to 100,50, so
								// Width is 100 and Height is 50.
								minX = System.Math.Min(bbox[0], bbox[2]);
								minY = System.Math.Min(bbox[1], bbox[3]);

								maxX = System.Math.Max(bbox[0], bbox[2]);
								maxY = System.Math.Max(bbox[1], bbox[3]);

								corners = new PdfPoint[]
								{
									new PdfPoint(minX, minY),
									new PdfPoint(maxX, minY),
									new PdfPoint(maxX, maxY),
									new PdfPoint(minX, maxY)
								};

								// *** Transform form xObject corners
								graphicsState.CTM.TransformPoints(corners);
							}

							List<PdfVisualObject> childVisualObjects = new List<PdfVisualObject>();

							for (int i = 0; i < formParser.ExtractBitmap.Count; i++)
							{
								childVisualObjects.Add(formParser.ExtractBitmap[i]);
							}

							PdfFormXObjectVisualObject formVisualObject = new PdfFormXObjectVisualObject();
							
							formVisualObject.FormXObjectID = xObjectName.Value;

							formVisualObject.VisualObjects = new PdfVisualObjectCollection(childVisualObjects);

							formVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

							formVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
							formVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

							formVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
							formVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

							formVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;

							formVisualObject.FormXObjectCorners = corners;
							formVisualObject.Width = maxX - minX;
							formVisualObject.Height = maxY - minY;

							PdfCosDictionary xObjectGroup = xObjectStream[PdfNames.Group] as PdfCosDictionary;
							if (xObjectGroup != null)
							{
								formVisualObject.TransparencyGroup = PdfGroupXObject.CreateFromCosDictionary(xObjectGroup);
							}

							m_pageVisualObjects.Add(formVisualObject);
						}
					}
				}
			}
			else if (op == PdfContentStreamOperatorType.BeginImage) // BI - start of inline image
			{
				// The inline image dictionary is read from the parser's work buffer rather than
				// from the operands.
				PdfCosDictionary inlineImage = logID.ParseDictionary(workBuffer, 0L, 0);

				PdfVisualImage inlinePdfImage = new PdfVisualImage();
				inlinePdfImage.ImageID = null;

				PdfPoint[] inlineCorners = new PdfPoint[] 
				{
					new PdfPoint(0, 0),
					new PdfPoint(1, 0),
					new PdfPoint(1, 1),
					new PdfPoint(0, 1)
				};

				graphicsState.CTM.TransformPoints(inlineCorners);

				inlinePdfImage.ImageCorners = inlineCorners;

				inlinePdfImage.Width = inlineImage.GetKeyValueAsInteger("/Width", 0);
				// Inline images may use the abbreviated keys W and H, so a zero from the full name
				// falls back to the short one; if both are absent the size stays zero.
				if (inlinePdfImage.Width == 0) // if Width not specified then try W
				{
					inlinePdfImage.Width = inlineImage.GetKeyValueAsInteger("/W", 0);
				}
				inlinePdfImage.Height = inlineImage.GetKeyValueAsInteger("/Height", 0);
				if (inlinePdfImage.Height == 0) // if Height not specified then try H
				{
					inlinePdfImage.Height = inlineImage.GetKeyValueAsInteger("/H", 0);
				}

				if (inlinePdfImage.DisplayWidth != 0)
				{
					inlinePdfImage.DpiX = (inlinePdfImage.Width * 72) / inlinePdfImage.DisplayWidth;
				}

				if (inlinePdfImage.DisplayHeight != 0)
				{
					inlinePdfImage.DpiY = (inlinePdfImage.Height * 72) / inlinePdfImage.DisplayHeight;
				}

				// The decoded inline image supplies only stream, colour space and bit depth; when
				// it comes back null the item keeps its size and corners with none of those.
				PdfVisualImage inlineBitmap = HandleInlineImage(new PdfContentStreamContainer(page.OrderContext as PdfCosDictionaryContainer), inlineImage, page.GenerateTemplate);
				if (inlineBitmap != null)
				{
					inlinePdfImage.ImageStream = inlineBitmap.ImageStream;

					inlinePdfImage.ColorSpace = inlineBitmap.ColorSpace;
					inlinePdfImage.BitsPerComponent = inlineBitmap.BitsPerComponent;
				}

				PdfVisualObject imgVisualObject = new PdfImageVisualObject(inlinePdfImage);
				imgVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

				imgVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
				imgVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

				imgVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
				imgVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

				imgVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;
				m_pageVisualObjects.Add(imgVisualObject);
			}
			// *** Color space
			else if (op == PdfContentStreamOperatorType.SetStrokeColorSpace)
			{
				HandleSetStrokeColorSpace(graphicsState, page.OrderContext, objectOperands[0] as PdfCosName);
			}
			else if (op == PdfContentStreamOperatorType.SetFillColorSpace)
			{
				HandleSetFillColorSpace(graphicsState, page.OrderContext, objectOperands[0] as PdfCosName);
			}
			else if (op == PdfContentStreamOperatorType.SetStrokeColor)
			{
				HandleSetStrokeColor(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetStrokeColorN)
			{
				HandleSetStrokeColor(graphicsState, doubleOperands);

				// A pattern name among the operands replaces the stroke colour space with a
				// pattern space holding that name, so the pen is later built from the pattern.
				if (objectOperands.Count > 0 && graphicsState.StrokeColorSpace.Type == PdfColorSpaceType.Pattern)
				{
					PdfCosName patternName = objectOperands[0] as PdfCosName;
					graphicsState.StrokePatternColorID = patternName.Value;

					graphicsState.StrokeColorSpace = new PdfPatternColorSpace(null);
					graphicsState.StrokeColorSpace.Name = patternName.Value;
				}
			}
			else if (op == PdfContentStreamOperatorType.SetFillColor)
			{
				HandleSetFillColor(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetFillColorN)
			{
				HandleSetFillColor(graphicsState, doubleOperands);

				// Same rule as for stroking: a named pattern switches the fill colour space to a
				// pattern space holding that name.
				if (objectOperands.Count > 0 && graphicsState.FillColorSpace.Type == PdfColorSpaceType.Pattern)
				{
					PdfCosName patternName = objectOperands[0] as PdfCosName;
					graphicsState.FillPatternColorID = patternName.Value;

					graphicsState.FillColorSpace = new PdfPatternColorSpace(null);
					graphicsState.FillColorSpace.Name = patternName.Value;
				}
			}
			else if (op == PdfContentStreamOperatorType.SetRgbStroke)
			{
				HandleSetRgbStroke(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetRgbFill)
			{
				HandleSetRgbFill(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetCmykStroke)
			{
				HandleSetCmykStroke(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetCmykFill)
			{
				HandleSetCmykFill(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetGrayStroke)
			{
				HandleSetGrayStroke(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetGrayFill)
			{
				HandleSetGrayFill(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetShading)
			{
				// The shading operator with no name operand, or a name that is not found in the
				// resources, adds nothing.
				if (objectOperands.Count > 0)
				{
					PdfCosName shadingName = objectOperands[0] as PdfCosName;
					PdfCosDictionaryContainer shadingDictionaryContainer = FindShadingInResources(page.OrderContext, shadingName) as PdfCosDictionaryContainer;

					if (shadingDictionaryContainer != null)
					{
						PdfShading shading = PdfShading.CreateFromCosDictionary(shadingDictionaryContainer);
						PdfShadingVisualObject shadingVisualObject = new PdfShadingVisualObject();
						shadingVisualObject.Shading = shading;
						shadingVisualObject.ShadingID = shadingName.Value;
						shadingVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

						shadingVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
						shadingVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

						shadingVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
						shadingVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

						shadingVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;
						m_pageVisualObjects.Add(shadingVisualObject);
					}
				}
			}
			// *** Text operators
			else if (op == PdfContentStreamOperatorType.BeginText)
			{
				HandleBeginText(graphicsState);
			}
			else if (op == PdfContentStreamOperatorType.SetTextMatrix)
			{
				HandleSetTextMatrix(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.MoveTextPosition)
			{
				HandleMoveTextPosition(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.MoveTextPositionSetLeading)
			{
				HandleMoveTextPositionSetLeading(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.MoveStartNextTextLine)
			{
				HandleMoveStartNextTextLine(graphicsState);
			}
			else if (op == PdfContentStreamOperatorType.SetCharacterSpacing)
			{
				HandleSetCharacterSpacing(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetWordSpacing)
			{
				HandleSetWordSpacing(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetTextHorizontalScaling)
			{
				HandleSetTextHorizontalScaling(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetTextLeading)
			{
				HandleSetTextLeading(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetTextRendering)
			{
				HandleSetTextRendering(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetTextRise)
			{
				HandleSetTextRise(graphicsState, doubleOperands);
			}
			else if (op == PdfContentStreamOperatorType.SetTextFontAndSize)
			{
				// The text parser is handed the current state before each text operator so font
				// changes and text runs use the up-to-date matrix and settings.
				m_textContentStreamParser.PrintDialog(graphicsState);
				m_textContentStreamParser.HandleOperator(op, doubleOperands, objectOperands); // Tf op

			}
			else if (op == PdfContentStreamOperatorType.ShowText ||
					 op == PdfContentStreamOperatorType.ShowText2 ||
					 op == PdfContentStreamOperatorType.ShowText3 ||
					 op == PdfContentStreamOperatorType.ShowText4)
			{
				m_textContentStreamParser.PrintDialog(graphicsState);
				m_textContentStreamParser.HandleOperator(op, doubleOperands, objectOperands);

				// Each run produced by the text parser becomes one text item carrying a snapshot
				// of the CTM, text matrix and spacing values at this moment.
				for (int i = 0; i < m_textContentStreamParser.OpenPage.Count; i++)
				{
					PdfTextVisualObject textVisualObject = new PdfTextVisualObject(m_textContentStreamParser.OpenPage[i]);
					textVisualObject.RenderingMode = graphicsState.TextRenderingMode;
					textVisualObject.CTM = new PdfMatrix(graphicsState.CTM);
					textVisualObject.TextMatrix = new PdfMatrix(graphicsState.Tm);

					textVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
					textVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

					textVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
					textVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

					textVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;

					textVisualObject.CharacterSpacing = graphicsState.CharacterSpacing;
					textVisualObject.WordSpacing = graphicsState.WordSpacing;
					textVisualObject.HorizontalScaling = graphicsState.HorizontalScaling;
					textVisualObject.TextLeading = graphicsState.TextLeading;
					textVisualObject.TextRise = graphicsState.TextRise;

					textVisualObject.AttachPane = graphicsState.FontDictionary;
					textVisualObject.CloneXmlFile = graphicsState.FontDictionaryID;

					m_pageVisualObjects.Add(textVisualObject);
				}

				// The runs are cleared after copying so the next show-text operator does not add
				// them again.
				m_textContentStreamParser.OpenPage.Clear();
			}
		}

		#endregion

		#region Private Methods

		/// <summary>
		/// Builds the pen from the stroke colour and line settings; a pattern stroke space yields a
		/// pattern pen instead of a plain one.
		/// </summary>
		private void SetStrokePen(PdfGraphicsState graphicsState, PdfPathVisualObject pathVisualObject)
		{
			if (graphicsState.StrokeColorSpace.Type == PdfColorSpaceType.Pattern)
			{
				pathVisualObject.Pen = new PdfPatternPen(graphicsState.StrokeColorSpace.CreateColor(graphicsState.StrokeColor) as PdfPatternColor, graphicsState.LineWidth);
			}
			else
			{
				pathVisualObject.Pen = new PdfPen(graphicsState.StrokeColorSpace.CreateColor(graphicsState.StrokeColor), graphicsState.LineWidth);
			}

			pathVisualObject.Pen.LineCap = graphicsState.LineCap;
			pathVisualObject.Pen.LineJoin = graphicsState.LineJoin;
			pathVisualObject.Pen.DashPattern = graphicsState.DashPattern;
			pathVisualObject.Pen.DashOffset = graphicsState.DashPhase;
		}

		/// <summary>
		/// Returns copies of the active path items with every point mapped through the CTM; the
		/// stored path keeps its untransformed points.
		/// </summary>
		private List<PdfPathItem> TransformActivePath(PdfGraphicsState graphicsState)
		{
			List<PdfPathItem> pathItems = new List<PdfPathItem>();

			for (int i = 0; i < m_activePath.Count; i++)
			{
				// Each item is copied before its points are overwritten so the items held in the
				// active path are left unchanged.
				PdfPathItem pathItem = new PdfPathItem(m_activePath[i]);

				if (pathItem.Points != null)
				{
					for (int p = 0; p < pathItem.Points.Length; p++)
					{
						pathItem.Points[p] = graphicsState.CTM.TransformPoint(pathItem.Points[p]);
					}
				}

				pathItems.Add(pathItem);
			}

			return pathItems;
		}

		/// <summary>
		/// Turns the active path into a stroked path item and then starts a new empty path, as
		/// painting always consumes the path.
		/// </summary>
		private void StrokePath(PdfGraphicsState graphicsState)
		{
			List<PdfPathItem> pathItems = TransformActivePath(graphicsState);

			PdfPathVisualObject pathVisualObject = new PdfPathVisualObject();
			pathVisualObject.PathItems = new PdfPathItemCollection(pathItems);

			SetStrokePen(graphicsState, pathVisualObject);

			pathVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

			pathVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
			pathVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

			pathVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
			pathVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

			pathVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;

			m_pageVisualObjects.Add(pathVisualObject);

			m_activePath = new List<PdfPathItem>();
		}

		/// <summary>
		/// Only FillOddEven selects the even-odd rule; both non-zero fill operators use the
		/// non-zero rule.
		/// </summary>
		private void FillPath(PdfGraphicsState graphicsState, PdfContentStreamOperatorType op)
		{
			List<PdfPathItem> pathItems = TransformActivePath(graphicsState);

			PdfPathVisualObject pathVisualObject = new PdfPathVisualObject();
			pathVisualObject.PathItems = new PdfPathItemCollection(pathItems);
			pathVisualObject.FillMode = op == PdfContentStreamOperatorType.FillOddEven ? PdfFillMode.EvenOdd : PdfFillMode.NonZeroWinding;

			if (graphicsState.FillColorSpace.Type == PdfColorSpaceType.Pattern)
			{
				pathVisualObject.Brush = new PdfPatternBrush(graphicsState.FillColorSpace.CreateColor(graphicsState.FillColor) as PdfPatternColor);
			}
			else
			{
				pathVisualObject.Brush = new PdfBrush(graphicsState.FillColorSpace.CreateColor(graphicsState.FillColor));
			}

			pathVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

			pathVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
			pathVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

			pathVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
			pathVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

			pathVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;

			m_pageVisualObjects.Add(pathVisualObject);

			m_activePath = new List<PdfPathItem>();
		}

		/// <summary>
		/// Fills and strokes the same path in one item; the close variants add CloseSubpath before
		/// this is called.
		/// </summary>
		private void FillStrokePath(PdfGraphicsState graphicsState, PdfContentStreamOperatorType op)
		{
			List<PdfPathItem> pathItems = TransformActivePath(graphicsState);

			PdfPathVisualObject pathVisualObject = new PdfPathVisualObject();
			pathVisualObject.PathItems = new PdfPathItemCollection(pathItems);
			pathVisualObject.FillMode = op == PdfContentStreamOperatorType.FillEvenOddStroke || op == PdfContentStreamOperatorType.CloseFillEvenOddStroke ? PdfFillMode.EvenOdd : PdfFillMode.NonZeroWinding;

			SetStrokePen(graphicsState, pathVisualObject);

			if (graphicsState.FillColorSpace.Type == PdfColorSpaceType.Pattern)
			{
				pathVisualObject.Brush = new PdfPatternBrush(graphicsState.FillColorSpace.CreateColor(graphicsState.FillColor) as PdfPatternColor);
			}
			else
			{
				pathVisualObject.Brush = new PdfBrush(graphicsState.FillColorSpace.CreateColor(graphicsState.FillColor));
			}

			pathVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

			pathVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
			pathVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

			pathVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
			pathVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

			pathVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;

			m_pageVisualObjects.Add(pathVisualObject);

			m_activePath = new List<PdfPathItem>();
		}

		/// <summary>
		/// The clip is added as a visible item and also becomes the current clipping path, so items
		/// drawn after it record it until the state is restored.
		/// </summary>
		private void ClipPath(PdfGraphicsState graphicsState, PdfContentStreamOperatorType op)
		{
			List<PdfPathItem> pathItems = TransformActivePath(graphicsState);

			PdfPathVisualObject pathVisualObject = new PdfPathVisualObject();
			pathVisualObject.PathItems = new PdfPathItemCollection(pathItems);
			pathVisualObject.FillMode = op == PdfContentStreamOperatorType.SetClipEvenOdd ? PdfFillMode.EvenOdd : PdfFillMode.NonZeroWinding;
			pathVisualObject.IsClippingPath = true;

			pathVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

			pathVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
			pathVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

			pathVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
			pathVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

			pathVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;

			m_pageVisualObjects.Add(pathVisualObject);

			// The active path is not cleared here, so the end-path operator that normally follows
			// a clip sees the clip item and drops the path.
			graphicsState.ClippingPath = pathVisualObject;
		}

		/// <summary>
		/// Emits an unpainted path item for an end-path operator, unless the path was just used as
		/// a clip.
		/// </summary>
		private void FinishPath(PdfGraphicsState graphicsState)
		{
			if (m_activePath.Count == 0)
				// *** Nothing to connect
				return;

			// *** If clipping path was handled for the last path then skip this one
			PdfPathVisualObject pathVisualObject = null;
			// When the last item added is a clipping path, this path is the one that produced the
			// clip, so it is discarded instead of being added twice.
			if ( m_pageVisualObjects.Count > 0)
			{
				pathVisualObject = m_pageVisualObjects[m_pageVisualObjects.Count - 1] as PdfPathVisualObject;
			    if (pathVisualObject != null && pathVisualObject.IsClippingPath == true)
			    {
				    m_activePath = new List<PdfPathItem>();
				    return;
			    }
			}

			List<PdfPathItem> pathItems = TransformActivePath(graphicsState);

	        pathVisualObject = new PdfPathVisualObject();
	        pathVisualObject.PathItems = new PdfPathItemCollection(pathItems);
	        pathVisualObject.CTM = new PdfMatrix(graphicsState.CTM);

	        pathVisualObject.GraphicsState = new PdfVisualObjectGraphicsState();
	        pathVisualObject.GraphicsState.ClippingPath = graphicsState.ClippingPath;

	        pathVisualObject.GraphicsState.FillAlpha = graphicsState.FillAlpha;
	        pathVisualObject.GraphicsState.StrokeAlpha = graphicsState.StrokeAlpha;

	        pathVisualObject.GraphicsState.DisconnectEditor = graphicsState.ExtGStateName;

	        m_pageVisualObjects.Add(pathVisualObject);

	        m_activePath = new List<PdfPathItem>();
		}


		#endregion
	}
}
