/*
 * Wraps a PDF widget annotation dictionary and exposes a form field's on-page look as typed
 * properties. Border, background and rotation live under /MK and /BS. Font and text color travel
 * together as one operator string: SortMethod builds it, ExtractBitmap stores it under /DA and
 * registers the font under /DR, and the TextColor getter and SortComponent parse a string of the
 * same form back. Most visual setters end by calling CreateAppearance; the virtual CloseNode and
 * ResolveAssembly paint the background fill and the border stroke into an appearance.
 * ConnectPackage reads or changes this widget's position among the widgets of its page.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Forms
{
	/// <summary>
	/// Represents visual widget, that displays field on the PDF page.
	/// </summary>
	public class PdfFieldWidget : PdfAnnotation
	{
		/// <summary>
		/// Owning field; Flatten uses it to remove either this widget or the whole field.
		/// </summary>
		private PdfField field;
		/// <summary>
		/// Cached focus and blur actions, filled by ReplaceForm from /AA when an existing
		/// dictionary is wrapped.
		/// </summary>
		private PdfAction focusAction;
		private PdfAction blurAction;
		/// <summary>
		/// Font behind the operator string; set by the Font property or parsed from Tf by
		/// SortComponent.
		/// </summary>
		private PdfFont widgetFont;

		/// <summary>
		/// Kept apart from Font: setting it writes nothing to the dictionary and does not rebuild
		/// the appearance.
		/// </summary>
		protected PdfFont appearanceFont;

		internal PdfFieldWidget()
		{
			// A new widget starts with a /BS entry of width 1, the same value the BorderWidth
			// getter falls back to.
			CosDict[PdfNames.Subtype] = PdfNames.Widget;
			PdfCosDictionary borderStyleDict = new PdfCosDictionary();
			borderStyleDict[PdfNames.S] = PdfNames.S;
			borderStyleDict[PdfNames.W] = new PdfCosNumber(1.0);
			CosDict[PdfNames.BS] = borderStyleDict;
			annotationType = PdfAnnotationType.Widget;
		}

		internal PdfFieldWidget(PdfCosDictionary dictionary)
			: base(dictionary)
		{
			annotationType = PdfAnnotationType.Widget;
			// Loads the focus and blur actions from the wrapped dictionary's /AA entry.
			ReplaceForm();
		}

		public PdfField Field
		{
			get
			{
				return field;
			}

			internal set
			{
				field = value;
			}
		}

		public PdfAction Focus
		{
			get
			{
				return focusAction;
			}

			set
			{
				focusAction = value;
				OpenNode("/Fo", focusAction);
			}
		}

		public PdfAction Blur
		{
			get
			{
				return blurAction;
			}

			set
			{
				blurAction = value;
				OpenNode("/Bl", blurAction);
			}
		}

		/// <summary>
		/// Gets or sets border color
		/// </summary>
		public PdfColor BorderColor
		{
			get
			{
				PdfColor color = null;

				PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

				if (mkDict != null)
				{
					PdfCosArray bcArray = mkDict.GetKeyValueAsArray("/BC", null);

					if (bcArray != null)
					{
						double[] values = bcArray.ReadArrayData();

						switch (values.Length)
						{
							case 1:
								color = new PdfGrayColor(values[0]);
								break;

							case 3:
								// Components in 0..1 become bytes with rounding, e.g. 0.5 gives
								// 255*0.5+0.5 = 128. An array of any length other than 1, 3 or 4
								// yields null.
								color = new PdfRgbColor((byte)(255 * values[0] + 0.5), (byte)(255 * values[1] + 0.5), (byte)(255 * values[2] + 0.5));
								break;

							case 4:
								color = new PdfCmykColor(values[0], values[1], values[2], values[3]);
								break;
						}
					}
				}

				return color;
			}

			set
			{
				// Null removes /BC and drops /MK once it is empty; in both branches the appearance
				// is rebuilt afterwards.
				if (value != null)
				{
					if (value.ColorSpace.Type != PdfColorSpaceType.Gray &&
						value.ColorSpace.Type != PdfColorSpaceType.Rgb &&
						value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
					{
						throw new ArgumentOutOfRangeException("BorderColor", "BorderColor must be Gray, RGB or CMYK.");
					}

					PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

					if (mkDict == null)
					{
						mkDict = new PdfCosDictionary();
						CosDict[PdfNames.MK] = mkDict;
					}

					double[] values = value.Components;
					PdfCosArray bcArray = new PdfCosArray(values);
					mkDict[PdfNames.BC] = bcArray;
				}
				else
				{
					PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

					if (mkDict != null)
					{
						mkDict[PdfNames.BC] = null;

						if (mkDict.Count == 0)
						{
							CosDict[PdfNames.MK] = null;
						}
					}
				}

				CreateAppearance();
			}
		}

		/// <summary>
		/// Gets or sets border width.
		/// </summary>
		public double BorderWidth
		{
			get
			{
				double width = 1.0;

				PdfCosDictionary bsDict = CosDict[PdfNames.BS] as PdfCosDictionary;

				if (bsDict != null)
				{
					width = bsDict.GetKeyValueAsNumber("/W", 1.0);
				}

				return width;
			}

			set
			{
				if (value < 0.0)
				{
					throw new ArgumentOutOfRangeException("BorderWidth");
				}

				// Skips the write and the appearance rebuild when the width is unchanged; a
				// missing /BS dictionary is created first.
				if (value != BorderWidth)
				{
					PdfCosDictionary bsDict = CosDict[PdfNames.BS] as PdfCosDictionary;

					if (bsDict == null)
					{
						bsDict = new PdfCosDictionary();
						CosDict[PdfNames.BS] = bsDict;
						bsDict[PdfNames.S] = PdfNames.S;
					}

					bsDict[PdfNames.W] = new PdfCosNumber(value);
					CreateAppearance();
				}
			}
		}

		/// <summary>
		/// Gets or sets background color.
		/// </summary>
		public PdfColor BackgroundColor
		{
			get
			{
				PdfColor color = null;

				PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

				if (mkDict != null)
				{
					PdfCosArray bgArray = mkDict.GetKeyValueAsArray("/BG", null);

					if (bgArray != null)
					{
						double[] values = bgArray.ReadArrayData();

						switch (values.Length)
						{
							case 1:
								color = new PdfGrayColor(values[0]);
								break;

							case 3:
								color = new PdfRgbColor((byte)(255 * values[0] + 0.5), (byte)(255 * values[1] + 0.5), (byte)(255 * values[2] + 0.5));
								break;

							case 4:
								color = new PdfCmykColor(values[0], values[1], values[2], values[3]);
								break;
						}
					}
				}

				return color;
			}

			set
			{
				if (value != null)
				{
					if (value.ColorSpace.Type != PdfColorSpaceType.Gray &&
						value.ColorSpace.Type != PdfColorSpaceType.Rgb &&
						value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
					{
						throw new ArgumentOutOfRangeException("BackgroundColor", "BackgroundColor must be Gray, RGB or CMYK.");
					}

					PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

					if (mkDict == null)
					{
						mkDict = new PdfCosDictionary();
						CosDict[PdfNames.MK] = mkDict;
					}

					double[] values = value.Components;
					PdfCosArray bgArray = new PdfCosArray(values);
					mkDict[PdfNames.BG] = bgArray;
				}
				else
				{
					PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

					if (mkDict != null)
					{
						mkDict[PdfNames.BG] = null;

						if (mkDict.Count == 0)
						{
							CosDict[PdfNames.MK] = null;
						}
					}
				}

				CreateAppearance();
			}
		}

		/// <summary>
		/// Gets or sets text color.
		/// </summary>
		public PdfColor TextColor
		{
			get
			{
				PdfColor color = null;

				string command = FieldDictionaryHelper.DisconnectDockingPane(CosDict);

				if (command != "")
				{
					// Tokens are scanned from the end, so the last color operator in the string
					// wins, and the loop stops at the first one that yields a color.
					string[] tokens = command.Split(new char[] { ' ', '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);

					for (int i = tokens.Length - 1; i >= 0; i--)
					{
						switch (tokens[i])
						{
							case "g":
								{
									double gray = double.Parse(tokens[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture);
									color = new PdfGrayColor(gray);
								}
								break;

							case "rg":
								{
									double red = double.Parse(tokens[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture);
									double green = double.Parse(tokens[i - 2], NumberStyles.Float, CultureInfo.InvariantCulture);
									double blue = double.Parse(tokens[i - 3], NumberStyles.Float, CultureInfo.InvariantCulture);
									// The operand just before rg is the last component, so
									// tokens[i-3], i-2 and i-1 reach the constructor in the order
									// they were written, whatever the local names say.
									color = new PdfRgbColor((byte)(blue * 255 + 0.5), (byte)(green * 255 + 0.5), (byte)(red * 255 + 0.5));
								}
								break;

							case "k":
								{
									double black = double.Parse(tokens[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture);
									double yellow = double.Parse(tokens[i - 2], NumberStyles.Float, CultureInfo.InvariantCulture);
									double magenta = double.Parse(tokens[i - 3], NumberStyles.Float, CultureInfo.InvariantCulture);
									double cyan = double.Parse(tokens[i - 4], NumberStyles.Float, CultureInfo.InvariantCulture);
									color = new PdfCmykColor(cyan, magenta, yellow, black);
								}
								break;

							case "sc":
								{
									// sc takes a variable number of operands: numbers are
									// collected backwards until a non-number, e.g. "0.2 0.4 0.6
									// sc" gives three values and an RGB color. Counts other than
									// 1, 3 or 4 leave the color null and the scan continues.
									List<double> vlist = new List<double>();
									int j = i - 1;

									while (j >= 0)
									{
										double v = 0;

										if (!double.TryParse(tokens[j], NumberStyles.Float, CultureInfo.InvariantCulture, out v))
										{
											break;
										}

										vlist.Insert(0, v);
										j--;
									}

									switch (vlist.Count)
									{
										case 1:
											color = new PdfGrayColor(vlist[0]);
											break;

										case 3:
											color = new PdfRgbColor((byte)(vlist[0] * 255 + 0.5), (byte)(vlist[1] * 255 + 0.5), (byte)(vlist[2] * 255 + 0.5));
											break;

										case 4:
											color = new PdfCmykColor(vlist[0], vlist[1], vlist[2], vlist[3]);
											break;
									}
								}
								break;
						}

						if (color != null)
						{
							break;
						}
					}
				}

				return color;
			}

			set
			{
				if (value != null &&
					value.ColorSpace.Type != PdfColorSpaceType.Gray &&
					value.ColorSpace.Type != PdfColorSpaceType.Rgb &&
					value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
				{
					throw new ArgumentOutOfRangeException("TextColor", "TextColor must be Gray, RGB or CMYK.");
				}

				// Rebuilds the operator string from the current font and the new color; null
				// writes the font part only.
				ExtractBitmap(widgetFont, value);
				CreateAppearance();
			}
		}

		/// <summary>
		/// Gets or sets the rotation in degrees.
		/// </summary>
		public override int Rotation
		{
			get
			{
				int rotation = 0;
				PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

				if (mkDict != null)
				{
					rotation = mkDict.GetKeyValueAsInteger("/R", 0);
				}

				return rotation;
			}

			set
			{
				switch (value)
				{
					case 0:
					case 90:
					case 180:
					case 270:
						if (value != Rotation)
						{
							PdfCosDictionary mkDict = CosDict[PdfNames.MK] as PdfCosDictionary;

							if (mkDict == null)
							{
								mkDict = new PdfCosDictionary();
								CosDict[PdfNames.MK] = mkDict;
							}

							mkDict[PdfNames.R] = new PdfCosNumber((double)value);
							CreateAppearance();
						}

						break;

					default:
						throw new ArgumentOutOfRangeException("Rotation");
				}
			}
		}

		/// <summary>
		/// Gets or sets the font.
		/// </summary>
		public PdfFont Font
		{
			get
			{
				return widgetFont;
			}
			set
			{
				widgetFont = value;

				// TrueType fonts get subsetting turned off before the font is registered for the
				// widget.
				PdfTrueTypeFont tt = widgetFont as PdfTrueTypeFont;
				if (tt != null)
				{
					tt.Subset = false;
				}

				// Passes the current TextColor so the rebuilt string keeps a color operator next
				// to the new font.
				ExtractBitmap(widgetFont, TextColor);
				CreateAppearance();
			}
		}

		/// <summary>
		/// Gets or sets the appearance font.
		/// </summary>
		public PdfFont AppearanceFont
		{
			get
			{
				return appearanceFont;
			}
			set
			{
				appearanceFont = value;
			}
		}

		public PdfFieldWidgetVisibility Visibility
		{
			get
			{

				PdfFieldWidgetVisibility visibility = PdfFieldWidgetVisibility.Visible;

				// Hidden takes priority over NoView, then Print: Hidden gives Hidden, NoView gives
				// HiddenPrintable, Print gives Visible, and none of them gives
				// VisibleNonPrintable.
				int flagNum = 3;

				if (Hidden)
				{
					flagNum = 0;
				}
				else if (NoView)
				{
					flagNum = 1;
				}
				else if (Print)
				{
					flagNum = 3;
				}
				else
				{
					flagNum = 2;
				}

				switch (flagNum)
				{
					case 3:
						visibility = PdfFieldWidgetVisibility.Visible;
						break;

					case 2:
						visibility = PdfFieldWidgetVisibility.VisibleNonPrintable;
						break;

					case 1:
						visibility = PdfFieldWidgetVisibility.HiddenPrintable;
						break;

					case 0:
						visibility = PdfFieldWidgetVisibility.Hidden;
						break;
				}

				return visibility;
			}

			set
			{
				// Overwrites the whole /F entry with the enum's numeric value, replacing every
				// other annotation flag.
				CosDict[PdfNames.F] = new PdfCosNumber((double)(int)value);
			}
		}

		internal int ConnectPackage
		{
			get
			{
				// Zero-based index of this widget among the page's widgets, counting non-widget
				// annotations out. For [Link, WidgetA, Text, this] it reaches 0 at WidgetA and 1
				// at this. Without a page it is -1.
				int index = -1;

				if (page != null)
				{
					for (int i = 0; i < page.Annotations.Count; i++)
					{
						if (page.Annotations[i].Type == PdfAnnotationType.Widget)
						{
							index++;
						}

						if (page.Annotations[i] == this)
						{
							break;
						}
					}
				}

				return index;
			}
			set
			{
				// Negative targets are clamped to 0.
				if (value < 0)
				{
					value = 0;
				}

				int curIndex = ConnectPackage;

				if (curIndex != value)
				{
					if (page != null)
					{
						// Walks neighbours in the direction of the move, counting every annotation
						// passed in offset and every widget passed in steps, until the wanted
						// number of widgets has been passed. From [Link, WidgetA, Text, this] with
						// target 0: steps is -1, Text makes offset -1, WidgetA makes offset -2 and
						// steps 0, so this moves two slots, before WidgetA. A target beyond the
						// last widget stops at the end of the list.
						int steps = value - curIndex;
						int offset = 0;
						int cindex = page.Annotations.IndexOf(this);

						if (steps < 0)
						{
							for (int i = cindex - 1; i >= 0; i--)
							{
								offset--;

								if (page.Annotations[i].Type == PdfAnnotationType.Widget)
								{
									steps++;
								}

								if (steps == 0)
								{
									break;
								}
							}
						}
						else
						{
							for (int i = cindex + 1; i < page.Annotations.Count; i++)
							{
								offset++;

								if (page.Annotations[i].Type == PdfAnnotationType.Widget)
								{
									steps--;
								}

								if (steps == 0)
								{
									break;
								}
							}
						}

						page.Annotations.MoveAnnotation(this, offset);
					}
				}
			}
		}

		/// <summary>
		/// Flattens widget.
		/// </summary>
		public override void Flatten()
		{
			// The page is read before base.Flatten and written back to the page field for the
			// removal below, then cleared at the end.
			PdfPage widgetPage = Page;
			base.Flatten();

			page = widgetPage;

			// A field whose only widget is this one is removed from the page's fields outright;
			// otherwise just this widget leaves the field.
			if (Field.Widgets.Count == 1)
			{
				widgetPage.Fields.Remove(Field);
			}
			else
			{
				Field.Widgets.Remove(this);
			}

			page = null;
		}

		internal override void SortComponent()
		{
			base.SortComponent();
			string fontRef = "";
			double fontSize = 0;

			string command = FieldDictionaryHelper.DisconnectDockingPane(CosDict);
			if (command != "")
			{
				// Splits on spaces only, unlike the TextColor getter, which also splits on line
				// breaks.
				string[] tokens = command.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);

				// The loop does not stop at a match, so when several Tf operators appear the one
				// nearest the start of the string is kept. The font name is two tokens before Tf
				// and the size one before.
				for (int i = tokens.Length - 1; i >= 0; i--)
				{
					if (tokens[i] == "Tf")
					{
						if ((i - 2) >= 0)
						{
							fontRef = tokens[i - 2];
						}

						double.TryParse(tokens[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture, out fontSize);
					}
				}
			}

			// With no Tf found, widgetFont keeps its previous value.
			if (fontRef != "")
			{
				PdfCosDictionary fontDict = FieldDictionaryHelper.BuildNode(CosDict, fontRef);

				if (fontDict != null)
				{
					// The name is resolved to a font dictionary through
					// FieldDictionaryHelper.BuildNode and loaded, then given the parsed size.
					widgetFont = PdfFont.Load(fontDict);

					if (widgetFont != null)
					{
						widgetFont.Size = fontSize;
					}
				}
			}
		}

		internal override void ReplaceForm()
		{
			base.ReplaceForm();

			PdfCosDictionary aaDict = CosDict[PdfNames.AA] as PdfCosDictionary;

			if (aaDict != null)
			{
				InitAdditionalAction(aaDict, "/Fo", ref focusAction);
				InitAdditionalAction(aaDict, "/Bl", ref blurAction);
			}
		}

		internal virtual string SortMethod(PdfFont font, PdfColor tcolor)
		{
			// Builds "name size Tf " plus one color operator, e.g. font /F1 at 12 with RGB (1, 0,
			// 0.5) gives "/F1 12 Tf 1 0 0.5 rg ". Numbers keep up to six decimals with invariant
			// formatting, and each part is empty when its input is null.
			string text = "";

			if (font != null)
			{
				text = string.Format(CultureInfo.InvariantCulture, "{0} {1:0.######} Tf ", font.Label, font.Size);
			}

			string regex = "";

			if (tcolor != null)
			{
				// doubleBuffer is a shared buffer; GetComponents fills it and returns how many
				// entries are valid, and that count picks g, rg or k.
				int colorLen = tcolor.GetComponents(doubleBuffer, 0);

				switch (colorLen)
				{
					case 1:
						regex = string.Format(CultureInfo.InvariantCulture, "{0:0.######} g ", doubleBuffer[0]);
						break;

					case 3:
						regex = string.Format(CultureInfo.InvariantCulture, "{0:0.######} {1:0.######} {2:0.######} rg ", doubleBuffer[0], doubleBuffer[1], doubleBuffer[2]);
						break;

					case 4:
						regex = string.Format(CultureInfo.InvariantCulture, "{0:0.######} {1:0.######} {2:0.######} {3:0.######} k ", doubleBuffer[0], doubleBuffer[1], doubleBuffer[2], doubleBuffer[3]);
						break;
				}
			}

			return text + regex;
		}

		internal void ExtractBitmap(PdfFont font, PdfColor tcolor)
		{
			string command = SortMethod(font, tcolor);

			// /DA is replaced even when both inputs are null, leaving an empty string.
			CosDict[PdfNames.DA] = new PdfCosString(command);

			if (font != null)
			{
				// /DR is created when missing, and its /Font entry is replaced by a new dictionary
				// that holds only this font under its label, so fonts registered there before are
				// dropped.
				PdfCosDictionary drDict = CosDict[PdfNames.DR] as PdfCosDictionary;

				if (drDict == null)
				{
					drDict = new PdfCosDictionary();
					CosDict[PdfNames.DR] = drDict;
				}

				PdfCosDictionary fontDict = new PdfCosDictionary();
				fontDict[font.Label] = font.CosDictionary;
				drDict[PdfNames.Font] = fontDict;
			}
		}

		internal virtual void CloseNode(PdfAnnotationAppearance appearance)
		{
			PdfColor bgColor = BackgroundColor;

			// Without a background color nothing is painted; otherwise the full appearance
			// rectangle from (0,0) to width by height is filled.
			if (bgColor != null)
			{
				double width = appearance.Width;
				double height = appearance.Height;

				ContentStreamBuilder.MoveTo(appearance.Graphics.ContentStream.InternalStream, 0.0, 0.0);
				ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, width, 0.0);
				ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, width, height);
				ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, 0.0, height);
				ContentStreamBuilder.ClosePath(appearance.Graphics.ContentStream.InternalStream);

				// Color space and components are set after the rectangle is built and before the
				// fill, so the fill uses the background color.
				ContentStreamBuilder.SetFillColorSpace(appearance.Graphics.ContentStream.InternalStream, bgColor.ColorSpace.Name);

				int valueLen = bgColor.GetComponents(doubleBuffer, 0);
				ContentStreamBuilder.SetFillColor(appearance.Graphics.ContentStream.InternalStream, bgColor.ColorSpace, doubleBuffer, 0, valueLen);

				ContentStreamBuilder.FillPath(appearance.Graphics.ContentStream.InternalStream);
			}
		}

		internal virtual double[] ResolveAssembly(PdfAnnotationAppearance appearance, bool bounds)
		{
			PdfColor brColor = BorderColor;
			double width = BorderWidth;

			double b_width = 0;
			double b_height = 0;

			double top = 0;
			double bottom = 0;
			double left = 0;
			double right = 0;

			// A border is drawn only when there is a color and a positive width.
			if (brColor != null && width > 0.0)
			{
				b_width = appearance.Width;
				b_height = appearance.Height;

				// The rectangle is inset by half the line width so the stroke stays inside the
				// box: width 2 on a 100 by 20 appearance strokes from (1,1) to (99,19), and its
				// outer edge lands on 0 and 100.
				ContentStreamBuilder.MoveTo(appearance.Graphics.ContentStream.InternalStream, width / 2, width / 2);
				ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, b_width - width / 2, width / 2);
				ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, b_width - width / 2, b_height - width / 2);
				ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, width / 2, b_height - width / 2);
				ContentStreamBuilder.ClosePath(appearance.Graphics.ContentStream.InternalStream);

				ContentStreamBuilder.SetStrokeColorSpace(appearance.Graphics.ContentStream.InternalStream, brColor.ColorSpace.Name);

				int valueLen = brColor.GetComponents(doubleBuffer, 0);
				ContentStreamBuilder.SetStrokeColor(appearance.Graphics.ContentStream.InternalStream, brColor.ColorSpace, doubleBuffer, 0, valueLen);

				ContentStreamBuilder.SetLineWidth(appearance.Graphics.ContentStream.InternalStream, width);
				ContentStreamBuilder.StrokePath(appearance.Graphics.ContentStream.InternalStream);

				// Callers get the space the border takes on each side, {top, bottom, left, right},
				// e.g. {2, 2, 2, 2} for width 2; all four are zero when no border was drawn.
				top = bottom = left = right = width;
			}

			return new double[] { top, bottom, left, right };
		}
	}
}
