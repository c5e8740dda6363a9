/*
 * Models a text markup annotation whose subtype selects highlight, underline, strike-out or
 * squiggly. Its type, rectangle and color live in the annotation dictionary. Each setter that
 * changes the look calls CreateAppearance, which rebuilds a Form XObject from those values and
 * stores it as the normal appearance. The rectangle setter also writes QuadPoints covering the
 * same box.
 */
using System;

using Mivoza.Pdf;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Annotations
{
	public class PdfTextMarkupAnnotation : PdfMarkupAnnotation
	{
		#region Public Constructors

		public PdfTextMarkupAnnotation()
		{
			// The subtype, rectangle and color are set before CreateAppearance runs, because it
			// reads all three back from the dictionary.
			CosDict[PdfNames.Subtype] = PdfNames.Highlight;
			CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
			CosDict[PdfNames.C] = new PdfCosArray(new double[] { 1, 1, 0 });

			annotationType = PdfAnnotationType.TextMarkup;

			CreateAppearance();
		}

		#endregion

		#region Internal Constructors

		/// <summary>
		/// Loaded annotations keep their existing appearance, and nothing is regenerated until a
		/// setter runs.
		/// </summary>
		internal PdfTextMarkupAnnotation(PdfCosDictionary dictionary) : base(dictionary)
		{
			annotationType = PdfAnnotationType.TextMarkup;
		}

		#endregion

		#region Public Properties


		public PdfTextMarkupAnnotationType TextMarkupType
		{
			get
			{
				// A missing or unrecognized subtype reads as Highlight.
				PdfTextMarkupAnnotationType type = PdfTextMarkupAnnotationType.Highlight;
				string subtype = CosDict.GetKeyValueAsString("/Subtype", "");

				if (subtype == "/Highlight")
				{
					type = PdfTextMarkupAnnotationType.Highlight;
				}
				else if (subtype == "/Squiggly")
				{
					type = PdfTextMarkupAnnotationType.Squiggly;
				}
				else if (subtype == "/StrikeOut")
				{
					type = PdfTextMarkupAnnotationType.StrikeOut;
				}
				else if (subtype == "/Underline")
				{
					type = PdfTextMarkupAnnotationType.Underline;
				}

				return type;
			}
			set
			{
				// Skipping an unchanged value avoids rebuilding the appearance. The new subtype
				// name is the enum member name with a slash: StrikeOut becomes /StrikeOut, which
				// the getter above maps back.
				if (value != this.TextMarkupType)
				{
					CosDict[PdfNames.Subtype] = new PdfCosName("/" + value.ToString());
					CreateAppearance();
				}
			}
		}

		#endregion

		#region Internal Properties

		internal override PdfStandardRectangle Rectangle
		{
			get
			{
				return base.Rectangle;
			}
			set
			{
				base.Rectangle = value;
				// Corners go upper left, upper right, lower left, lower right, so a box from (10,
				// 20) to (110, 40) gives 10 40 110 40 10 20 110 20.
				CosDict[PdfNames.QuadPoints] = new PdfCosArray(new double[] { value.LLX, value.URY, value.URX, value.URY, value.LLX, value.LLY, value.URX, value.LLY });
				CreateAppearance();
			}
		}

		#endregion

		#region Public Properties

		public PdfColor TextMarkupColor
		{
			get
			{
				PdfColor color = null;
				PdfCosArray d = CosDict[PdfNames.C] as PdfCosArray;
				if (d != null)
				{
					double[] components = d.ReadArrayData();

					// One component is gray, three are RGB and four are CMYK; any other count
					// leaves the result null.
					switch (components.Length)
					{
						case 1:
							color = new PdfGrayColor(components[0]);
							break;
						case 3:
							// Components are scaled to bytes with rounding: 0.5 gives 128.0, and
							// 1.0 gives 255.5, which is cast down to 255.
							color = new PdfRgbColor((byte)(255.0 * components[0] + 0.5), (byte)(255.0 * components[1] + 0.5), (byte)(255.0 * components[2] + 0.5));
							break;
						case 4:
							color = new PdfCmykColor(components[0], components[1], components[2], components[3]);
							break;
					}
				}
				return color;
			}
			set
			{
				if (value != null)
				{
					// Colors in other spaces are rejected before anything is written.
					if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
					{
						throw new ArgumentOutOfRangeException("TextMarkupColor", "TextMarkupColor must be Gray, RGB or CMYK.");
					}

					double[] components = value.Components;

					CosDict[PdfNames.C] = new PdfCosArray(components);
				}
				else
				{
					// Null assigns null to the color key, and the rebuilt appearance then draws no
					// mark.
					CosDict[PdfNames.C] = null;
				}

				CreateAppearance();
			}
		}

		#endregion

		#region Internal Methods
		
		internal override void CreateAppearance()
		{
			PdfCosStream stream = new PdfCosStream();
            stream[PdfNames.Type] = PdfNames.XObject;
            stream[PdfNames.Subtype] = PdfNames.Form;
            stream[PdfNames.FormType] = new PdfCosNumber(1);

			PdfCosArray procSet = new PdfCosArray();
			procSet.Add(PdfNames.PDF);

			PdfCosDictionary resourceDictionary = new PdfCosDictionary();
			resourceDictionary[PdfNames.ProcSet] = procSet;

			// Stays empty when no graphics state is needed, so the stream then starts directly
			// with the drawing.
			string opacityOperator = "";

			// Highlights always get the multiply blend state and ignore Opacity. Other types get a
			// state only when Opacity is in [0, 1), and that state also sets the multiply blend.
			if (this.TextMarkupType == PdfTextMarkupAnnotationType.Highlight)
			{
				PdfCosDictionaryContainer grDictionary = new PdfCosDictionaryContainer();
				grDictionary[PdfNames.Type] = PdfNames.ExtGState;
				grDictionary[PdfNames.BM] = PdfNames.Multiply;

				PdfCosDictionary extGState = new PdfCosDictionary();
				extGState["/MultiplyBlendMode"] = grDictionary;
				resourceDictionary[PdfNames.ExtGState] = extGState;

				opacityOperator = "/MultiplyBlendMode gs\r\n";
			}
			else if (this.Opacity < 1 && this.Opacity >= 0)
			{
				PdfCosDictionaryContainer grDictionary = new PdfCosDictionaryContainer();
				grDictionary[PdfNames.Type] = PdfNames.ExtGState;
				grDictionary[PdfNames.CA] = new PdfCosNumber(this.Opacity);
				grDictionary[PdfNames.ca] = new PdfCosNumber(this.Opacity);
				grDictionary[PdfNames.BM] = PdfNames.Multiply;

				PdfCosDictionary extGState = new PdfCosDictionary();
				extGState["/Opacity"] = grDictionary;
				resourceDictionary[PdfNames.ExtGState] = extGState;

				opacityOperator = "/Opacity gs\r\n";
			}

			stream[PdfNames.Resources] = resourceDictionary;

			PdfStandardRectangle r = this.Rectangle;

			//get the rectangle dimensions
			double width = r.Width;
			double height = r.Height;
			int rotate = this.Rotation;

			//swap the dimensions if rotated
			if (rotate == 90 || rotate == -90 || rotate == 270 || rotate == -270)
			{
				width = r.Height;
				height = r.Width;
			}

			//set bounding box
			double[] bbox = new double[4] { 0, 0, width, height };
			stream[PdfNames.BBox] = new PdfCosArray(bbox);

			//set matrix
			double[] matrix = Pcl.ContentStreamBuilder.BoxRotationMatrix(bbox, rotate);
			stream[PdfNames.Matrix] = new PdfCosArray(matrix);

			stream.InternalStream = new PdfBlockStream();

			Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, opacityOperator);

			//set outline color
			PdfColor outlineColor = TextMarkupColor;
			if (outlineColor != null)
			{
				// GetComponents fills doubleBuffer and returns how many values it wrote, which
				// tells WriteDeviceColor how many to read.
				int outlineColorComponentLength = outlineColor.GetComponents(doubleBuffer, 0);

				switch (TextMarkupType)
				{
					case PdfTextMarkupAnnotationType.Highlight:
						// Highlight fills the whole box and passes false to WriteDeviceColor,
						// where the stroked types below pass true.
						Pcl.PdfSyntaxWriter.WriteDeviceColor(stream.InternalStream, doubleBuffer, 0, outlineColorComponentLength, false);
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "0 0 ");
						Pcl.PdfSyntaxWriter.WriteReals(stream.InternalStream, width, height);
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "re f");
						break;
					case PdfTextMarkupAnnotationType.Underline:
						// Underline strokes a 1-unit line at y = 0.5 across the full width.
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "1 w ");
						Pcl.PdfSyntaxWriter.WriteDeviceColor(stream.InternalStream, doubleBuffer, 0, outlineColorComponentLength, true);
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "0 0.5 m ");
						Pcl.PdfSyntaxWriter.WriteReals(stream.InternalStream, width);
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "0.5 l S");
						break;
					case PdfTextMarkupAnnotationType.StrikeOut:
						Pcl.PdfSyntaxWriter.WriteDeviceColor(stream.InternalStream, doubleBuffer, 0, outlineColorComponentLength, true);
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "0 ");
						// Strike-out strokes a line across the full width at half the height.
						Pcl.PdfSyntaxWriter.WriteReals(stream.InternalStream, height / 2.0);
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "m ");
						Pcl.PdfSyntaxWriter.WriteReals(stream.InternalStream, width, (height / 2.0));
						Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, " l S");
						break;
					case PdfTextMarkupAnnotationType.Squiggly:
                        Pcl.PdfSyntaxWriter.WriteDeviceColor(stream.InternalStream, doubleBuffer, 0, outlineColorComponentLength, true);

                        Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "0 0 m ");

                        // Squiggly draws a zigzag from the origin, with y alternating between 2
                        // and 0 every 2 units while x stays below the width; for width 7 the
                        // points are (2, 2), (4, 0) and (6, 2).
                        var down = true;
                        var waveHeight = 2d;
                        var step = waveHeight;

                        for (var x = step; x < width; x += step)
                        {
                            Pcl.PdfSyntaxWriter.WriteReals(stream.InternalStream, x, down ? waveHeight : 0);
                            Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "l ");

                            down = !down;
                        }
                        Pcl.PdfSyntaxWriter.WriteText(stream.InternalStream, "S");
                        break;
				}
			}
			// The content is Flate-compressed and the Filter entry is set to match, so readers can
			// decode it.
			stream.InternalStream = Pcl.StreamFilters.FlateEncode(stream.InternalStream);

            stream[PdfNames.Filter] = PdfNames.FlateDecode;

			PdfCosDictionary apDictionary = new PdfCosDictionary();
			apDictionary[PdfNames.N] = stream;

			// The appearance dictionary holds only the normal entry and replaces any earlier AP,
			// and the appearance field wraps the same stream.
			CosDict[PdfNames.AP] = apDictionary;

			appearance = new PdfAnnotationAppearance(stream);
		}

		#endregion

	}
}
