using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Annotations
{
	#region PdfStampAnnotation

	/// <summary>
	/// Represents rubber stamp annotation.
	/// </summary>
	public class PdfRubberStampAnnotation : PdfMarkupAnnotation
	{
		#region PdfStampAnnotation()

		/// <summary>
		/// Initializes new instance of the PdfRubberStampAnnotation class.
		/// </summary>
		public PdfRubberStampAnnotation()
			: base()
		{
			base.CosDictionary[PdfNames.Subtype] = PdfNames.Stamp;
			base.CosDictionary[PdfNames.Name] = PdfNames.Draft;
			base.CosDictionary[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
			base.CosDictionary[PdfNames.C] = new PdfCosArray(new double[] { 1, 0, 0 });
			annotationType = PdfAnnotationType.RubberStamp;
		}

		#endregion // PdfStampAnnotation()

		#region PdfStampAnnotation(PdfCosDictionary dictionary)

		/// <summary>
		/// Initializes new instance of the PdfRubberStampAnnotation class.
		/// </summary>
		/// <param name="dictionary"></param>
		internal PdfRubberStampAnnotation(PdfCosDictionary dictionary)
			: base(dictionary)
		{
			annotationType = PdfAnnotationType.RubberStamp;
		}

		#endregion // PdfStampAnnotation(PdfCosDictionary dictionary)

		#region internal override void CreateAppearance()

		/// <summary>
		/// Regenerates default appearance.
		/// </summary>
		internal override void CreateAppearance()
		{
			// A null or empty name is replaced by a single space, so the text form has a nonzero width.
			string stampName = (string.IsNullOrEmpty(this.StampName) ? " " : this.StampName).ToUpper();

			// create appearance

			PdfStandardFont font = new PdfStandardFont(PdfStandardFontFace.HelveticaBold, 10);

			// The form is sized to the text at 10 points, so the later scale to the box stretches
			// the label to fill it.
			PdfFormXObject xObject = new PdfFormXObject(font.GetTextWidth(stampName), font.Size);

			PdfStringAppearanceOptions appearanceOptions = new PdfStringAppearanceOptions();
			appearanceOptions.Font = font;
			appearanceOptions.Brush = new PdfBrush(this.Color);

			PdfStringLayoutOptions layoutOptions = new PdfStringLayoutOptions();
			layoutOptions.X = xObject.Width / 2;
			layoutOptions.Y = xObject.Height / 2;
			layoutOptions.HorizontalAlign = PdfStringHorizontalAlign.Center;
			layoutOptions.VerticalAlign = PdfStringVerticalAlign.Middle;

			xObject.Graphics.DrawString(stampName, appearanceOptions, layoutOptions);
			xObject.Graphics.CompressAndClose();

			PdfCosStream stream = new PdfCosStream();
			stream[PdfNames.Type] = (PdfNames.XObject);
			stream[PdfNames.Subtype] = PdfNames.Form;
			stream[PdfNames.FormType] = new PdfCosNumber(1);

			PdfCosDictionary local_xObject = new PdfCosDictionary();
			local_xObject["/StampText"] = xObject.ContentStreamContainer;

			PdfCosArray procSet = new PdfCosArray();
			procSet.Add(PdfNames.PDF);

			PdfCosDictionary resources = new PdfCosDictionary();
			resources[PdfNames.ProcSet] = procSet;
			resources[PdfNames.XObject] = local_xObject;

			// opacity

			string content = "";

			// An ExtGState is added only for opacities from 0 up to but not including 1, so fully
			// opaque stamps carry no graphics-state resource.
			if (this.Opacity < 1 && this.Opacity >= 0)
			{
				PdfCosDictionaryContainer gState = new PdfCosDictionaryContainer();
				gState[PdfNames.Type] = PdfNames.ExtGState;
				gState[PdfNames.CA] = new PdfCosNumber(this.Opacity);
				gState[PdfNames.ca] = new PdfCosNumber(this.Opacity);

				PdfCosDictionary local_gState = new PdfCosDictionary();
				local_gState["/Opacity"] = gState;
				resources[PdfNames.ExtGState] = local_gState;

				// This operator must come before any drawing in the stream so that both the stroke
				// and the text use the /Opacity state.
				content = "/Opacity gs\r\n";
			}

			stream[PdfNames.Resources] = resources;
			stream.InternalStream = new PdfBlockStream();
			PdfSyntaxWriter.WriteText(stream.InternalStream, content);

			// bbox

			double[] sectionrect = this.Rectangle.ToStandardArray();
			// Abs keeps the box positive when the rectangle is stored with its corners reversed,
			// e.g. [100 50 20 10] gives width 80 and height 40.
			double[] bbox = new[] { 0.0, 0.0, Math.Abs(sectionrect[2] - sectionrect[0]), Math.Abs(sectionrect[3] - sectionrect[1]) };

			// At quarter turns the width and height swap, so an 80 x 40 rectangle becomes a 40 x
			// 80 box before rotation.
			if (this.Rotation == 90 || this.Rotation == -90 || this.Rotation == 270 || this.Rotation == -270)
			{
				double swapped = bbox[2];
				bbox[2] = bbox[3];
				bbox[3] = swapped;
			}

			stream[PdfNames.BBox] =  new PdfCosArray(bbox);

			// matrix

			double[] matrix = ContentStreamBuilder.BoxRotationMatrix(bbox, this.Rotation);
			stream[PdfNames.Matrix] =  new PdfCosArray(matrix);

			// content

			if (this.Color != null)
			{
				// The return value is passed on as the number of components written into
				// numberBuffer.
				int colorCode = this.Color.GetComponents(doubleBuffer, 0);

				ContentStreamBuilder.SetFillColorSpace(stream.InternalStream, this.Color.ColorSpace.Name);
				ContentStreamBuilder.SetFillColor(stream.InternalStream, this.Color.ColorSpace, doubleBuffer, 0, colorCode);
				ContentStreamBuilder.SetStrokeColorSpace(stream.InternalStream, this.Color.ColorSpace.Name);
				ContentStreamBuilder.SetStrokeColor(stream.InternalStream, this.Color.ColorSpace, doubleBuffer, 0, colorCode);
				ContentStreamBuilder.SetLineWidth(stream.InternalStream, 1);
				// The frame is inset by 1 on each side, so a 1-unit line stays inside the box.
				ContentStreamBuilder.AddRoundedRectangle(stream.InternalStream, 1, 1, bbox[2] - 2, bbox[3] - 2, 5, 5, 0);
				ContentStreamBuilder.StrokePath(stream.InternalStream);
				// This flips the y axis and shifts up by 10, matching the font size used for the
				// text form.
				ContentStreamBuilder.ConcatenateMatrix(stream.InternalStream, 1, 0, 0, -1, 0, 10);
				// The text starts 4 units in and is scaled to bbox width minus 8, leaving 4 units
				// of margin on each side.
				ContentStreamBuilder.DrawXObject(stream.InternalStream, "/StampText", 4, 0, xObject.Width, xObject.Height, 0, (bbox[2] - 8) / xObject.Width, bbox[3] / xObject.Height, 1, 1);

				// Compression happens only on the colored branch; without a color the stream holds
				// just the opacity operator and no filter.
				stream.InternalStream = StreamFilters.FlateEncode(stream.InternalStream);
				stream[PdfNames.Filter] = PdfNames.FlateDecode;
			}

			// regiser appearance

			PdfCosDictionary cosAppearance = new PdfCosDictionary();
			cosAppearance[PdfNames.N] = stream;
			base.CosDictionary[PdfNames.AP] = cosAppearance;

			appearance = new PdfAnnotationAppearance(stream);
		}

		#endregion // internal override void CreateAppearance()

		#region public string StampName - R/W

		/// <summary>
		/// Gets or sets the name of the annotation.
		/// </summary>
		public string StampName
		{
			get
			{
				// The leading slash of the stored name is stripped, and a missing /Name reads back
				// as an empty string.
				string current = base.CosDictionary.GetKeyValueAsString("/Name", "/").Substring(1);
				return PdfSyntax.UnescapeName(current);
			}
			set
			{
				if (value == null || value == "")
					throw new ArgumentNullException("StampName cannot be null or empty.");

				// Only a changed name is written, so setting the same value leaves the dictionary
				// and appearance as they are.
				if (value != this.StampName)
				{
					if (PdfRubberStampAnnotationName.IsStandardStamp(value))
					{
						// The appearance is rebuilt only for stock names; a custom name is stored
						// but the current appearance is kept.
						base.CosDictionary[PdfNames.Name] = PdfNames.GetMatchingName("/" + value);
						this.CreateAppearance();
					}
					else
						base.CosDictionary[PdfNames.Name] = PdfNames.GetMatchingName("/" + PdfSyntax.EscapeName(value));
				}
			}
		}

		#endregion // public string StampName - R/W

		#region public override double Opacity - R/W

		/// <summary>
		/// Gets or sets the opacity of the annotation.
		/// </summary>
		public override double Opacity
		{
			get
			{
				return base.Opacity;
			}
			set
			{
				if (this.Opacity != value)
				{
					base.Opacity = value;

					// Opacity is baked into the generated stream, so a stock stamp must be redrawn
					// when it changes.
					if (PdfRubberStampAnnotationName.IsStandardStamp(this.StampName))
						this.CreateAppearance();
				}
			}
		}

		#endregion // public override double Opacity - R/W

		#region public PdfColor Color - R/W

		/// <summary>
		/// Gets or sets the color of the annotation.
		/// </summary>
		public PdfColor Color
		{
			get
			{
				PdfColor color = null;

				PdfCosArray cosarray = base.CosDictionary[PdfNames.C] as PdfCosArray;
				if (cosarray != null)
				{
					double[] dcolor = cosarray.ReadArrayData();

					// An array of any other length gives a null color.
					switch (dcolor.Length)
					{
						case 1:
							color = new PdfGrayColor(dcolor[0]);
							break;

						case 3:
							// The components are scaled to bytes with rounding, e.g. 0.5 gives
							// 128.
							color = new PdfRgbColor((byte)(255 * dcolor[0] + 0.5), (byte)(255 * dcolor[1] + 0.5), (byte)(255 * dcolor[2] + 0.5));
							break;

						case 4:
							color = new PdfCmykColor(dcolor[0], dcolor[1], dcolor[2], dcolor[3]);
							break;
					}
				}

				return color;
			}
			set
			{
				if (value != null)
				{
					// Only the three device spaces are accepted, because /C can hold only 1, 3 or
					// 4 numbers.
					if (value.ColorSpace.Type != PdfColorSpaceType.Gray &&
						value.ColorSpace.Type != PdfColorSpaceType.Rgb &&
						value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
						throw new ArgumentOutOfRangeException("Color", "Color must be Gray, RGB or CMYK.");

					double[] dcolor = value.Components;
					base.CosDictionary[PdfNames.C] = new PdfCosArray(dcolor);
				}
				else
					base.CosDictionary[PdfNames.C] = null;

				this.CreateAppearance();
			}
		}

		#endregion // public PdfColor Color - R/W

		#region internal override PdfStandardRectangle Rectangle - R/W

		internal override PdfStandardRectangle Rectangle
		{
			get
			{
				return base.Rectangle;
			}
			set
			{
				base.Rectangle = value;
				// The box and matrix come from the rectangle, so any resize redraws the stamp.
				this.CreateAppearance();
			}
		}

		#endregion // internal override PdfStandardRectangle Rectangle - R/W
	}

	#endregion // PdfStampAnnotation

	#region PdfRubberStampAnnotationName

	/// <summary>
	/// Used to set ready-made templates for rubber stamp annotations.
	/// </summary>
	public class PdfRubberStampAnnotationName
	{
		#region Stock names

		/// <summary>
		/// Represents Approved rubber stamp name.
		/// </summary>
		public const string Approved = "Approved";

		/// <summary>
		/// Represents As Is rubber stamp name.
		/// </summary>
		public const string AsIs = "AsIs";

		/// <summary>
		/// Represents Confidential rubber stamp name.
		/// </summary>
		public const string Confidential = "Confidential";

		/// <summary>
		/// Represents Departmental rubber stamp name.
		/// </summary>
		public const string Departmental = "Departmental";

		/// <summary>
		/// Represents Draft rubber stamp name.
		/// </summary>
		public const string Draft = "Draft";

		/// <summary>
		/// Represents Experimental rubber stamp name.
		/// </summary>
		public const string Experimental = "Experimental";

		/// <summary>
		/// Represents Expired rubber stamp name.
		/// </summary>
		public const string Expired = "Expired";

		/// <summary>
		/// Represents Final rubber stamp name.
		/// </summary>
		public const string Final = "Final";

		/// <summary>
		/// Represents For Comment rubber stamp name.
		/// </summary>
		public const string ForComment = "ForComment";

		/// <summary>
		/// Represents For Public Release rubber stamp name.
		/// </summary>
		public const string ForPublicRelease = "ForPublicRelease";

		/// <summary>
		/// Represents Not Approved rubber stamp name.
		/// </summary>
		public const string NotApproved = "NotApproved";

		/// <summary>
		/// Represents Not For Public Release rubber stamp name.
		/// </summary>
		public const string NotForPublicRelease = "NotForPublicRelease";

		/// <summary>
		/// Represents Sold rubber stamp name.
		/// </summary>
		public const string Sold = "Sold";

		/// <summary>
		/// Represents Top Secret rubber stamp name.
		/// </summary>
		public const string TopSecret = "TopSecret";

		#endregion // Stock names

		#region PdfRubberStampAnnotationName()

		/// <summary>
		/// The private constructor means this type only holds constants.
		/// </summary>
		private PdfRubberStampAnnotationName()
		{
		}

		#endregion // PdfRubberStampAnnotationName()

		#region IsStandardStamp

		/// <summary>
		/// Shows whether the stamp name is one of the stock names.
		/// </summary>
		/// <param name="stampName">The string that represents stamp name.</param>
		/// <returns>True if the string represents registered stamp, otherwise false.</returns>
		internal static bool IsStandardStamp(string stampName)
		{
			return
				stampName == Approved 			||
				stampName == AsIs 				||
				stampName == Confidential 		||
				stampName == Departmental 		||
				stampName == Draft				||
				stampName == Experimental 		||
				stampName == Expired 			||
				stampName == Final 				||
				stampName == ForComment 		||
				stampName == ForPublicRelease 	||
				stampName == NotApproved 		||
				stampName == NotForPublicRelease||
				stampName == Sold 				||
				stampName == TopSecret 			;
		}

		#endregion // IsStandardStamp
	}

	#endregion // PdfRubberStampAnnotationName
}
