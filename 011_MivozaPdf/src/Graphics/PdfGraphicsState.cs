using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Graphics.Text;

using Mivoza.Pdf;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents the state of a PDF graphics. This class provides members to access and modify state parameters.
	/// </summary>
	[System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
	public class PdfGraphicsState
	{
		/// <summary>
		/// Holds whatever object was assigned. Both copy paths pass the same reference on, so
		/// copies share one object.
		/// </summary>
		internal PdfPathVisualObject ClippingPath
		{
			get
			{
				return this.pathVisualObject;
			}
			set
			{
				this.pathVisualObject = value;
			}
		}

		internal string ExtGStateName
		{
			get
			{
				return this.extGStateName;
			}
			set
			{
				this.extGStateName = value;
			}
		}

		/// <summary>
		/// Initializes new instance of the <see cref="PdfGraphicsState" />.
		/// </summary>
		public PdfGraphicsState()
		{
			// The defaults are a DeviceGray black stroke and fill, width 1, flat caps, miter
			// joins, miter limit 10, no dash, and identity matrices. The change checks in
			// ApplyPen and ApplyBrush compare against these, so a pen that matches them writes nothing.
			this.strokeColorSpace = new PdfGrayColorSpace();
			this.strokeColorSpaceID = "/DeviceGray";
			this.strokePatternColorID = "";
			this.strokeColor = new double[] { 0 };
			this.fillColorSpace = new PdfGrayColorSpace();
			this.fillColorSpaceID = "/DeviceGray";
			this.fillPatternColorID = "";
			this.fillColor = new double[] { 0 };
			this.strokeAlpha = 1.0;
			this.fillAlpha = 1.0;
			this.lineWidth = 1.0;
			this.lineCap = PdfLineCap.Flat;
			this.lineJoin = PdfLineJoin.Miter;
			this.dashPhase = 0;
			this.dashPattern = null;
			this.miterLimit = 10;
			this.ctm = new PdfMatrix();
			this.tm = new PdfMatrix();
			this.tlm = new PdfMatrix();
			this.characterSpacing = 0;
			this.wordSpacing = 0;
			this.horizontalScaling = 1;
			this.textLeading = 0;
			this.textRenderingMode = PdfTextRenderingMode.FillText;
			this.textRise = 0;
			this.clipDepth = 0;
			this.blendMode = PdfBlendMode.Normal;

			this.extGStateName = "";
			this.pathVisualObject = null;
		}

		/// <summary>
		/// Initializes new instance of the <see cref="PdfGraphicsState" /> copy.
		/// </summary>
		/// <param name="source"><see cref="PdfGraphicsState" /> that should be copied.</param>
		public PdfGraphicsState(PdfGraphicsState source)
		{
			// Color spaces, font dictionary and the path object are shared with the source. The
			// color and dash arrays are cloned and the matrices are copied, so changing those on
			// the copy leaves the source unchanged.
			this.strokeColorSpace = source.StrokeColorSpace;
			this.strokeColorSpaceID = source.StrokeColorSpaceID;
			this.strokePatternColorID = source.StrokePatternColorID;
			// If the source color is null, the copy's color stays null rather than getting the
			// default black.
			if(source.StrokeColor != null) this.strokeColor = (double[])source.StrokeColor.Clone();

			this.fillColorSpace = source.FillColorSpace;
			this.fillColorSpaceID = source.FillColorSpaceID;
			this.fillPatternColorID = source.FillPatternColorID;
			if(source.FillColor != null) this.fillColor = (double[])source.FillColor.Clone();
			this.strokeAlpha = source.StrokeAlpha;
			this.fillAlpha = source.FillAlpha;
			this.lineWidth = source.LineWidth;
			this.lineCap = source.LineCap;
			this.lineJoin = source.LineJoin;
			this.dashPhase  = source.DashPhase;

			// A null source dash pattern leaves the copy with no dash pattern.
			if(source.DashPattern != null) this.dashPattern = (double[])source.DashPattern.Clone();

			this.miterLimit = source.MiterLimit;
			this.ctm = new PdfMatrix(source.CTM);
			this.tm = new PdfMatrix(source.Tm);
			this.tlm = new PdfMatrix(source.Tlm);
			this.characterSpacing = source.CharacterSpacing;
			this.wordSpacing = source.WordSpacing;
			this.horizontalScaling = source.HorizontalScaling;
			this.textLeading = source.TextLeading;
			this.textRenderingMode = source.TextRenderingMode;
			this.textRise = source.TextRise;
			this.fontSize = source.FontSize;
			this.fontDictionaryID = source.FontDictionaryID;
			this.fontDictionary = source.FontDictionary;
			this.clipDepth = source.ClipDepth;
			this.blendMode = source.BlendMode;
			this.extGStateName = source.ExtGStateName;
			this.pathVisualObject = source.pathVisualObject;
		}
		
		/// <summary>
		/// Gets or sets the stroke color.
		/// </summary>
		public virtual double[] StrokeColor
		{ 
			get{return this.strokeColor;}
			set{this.strokeColor = value;}
		}

		/// <summary>
		/// Gets or sets the stroke color space.
		/// </summary>
		public PdfColorSpace StrokeColorSpace
		{ 
			get{return this.strokeColorSpace;}
			set{this.strokeColorSpace = value;}
		}

		/// <summary>
		/// Gets or sets the stroke pattern color ID.
		/// </summary>
		public string StrokePatternColorID
		{ 
			get{return this.strokePatternColorID;}
			set{this.strokePatternColorID = value;}
		}
		/// <summary>
		/// Gets or sets the stroke color space ID.
		/// </summary>
		public string StrokeColorSpaceID
		{ 
			get{return this.strokeColorSpaceID;}
			set{this.strokeColorSpaceID = value;}
		}
		/// <summary>
		/// Gets or sets the fill color.
		/// </summary>
		public virtual double[] FillColor
		{ 
			get{return this.fillColor;}
			set{this.fillColor = value;}
		}

		/// <summary>
		/// Gets or sets the fill color space.
		/// </summary>
		public PdfColorSpace FillColorSpace
		{ 
			get{return this.fillColorSpace;}
			set{this.fillColorSpace = value;}
		}
		/// <summary>
		/// Gets or sets the fill pattern color ID.
		/// </summary>
		public string FillPatternColorID
		{ 
			get{return this.fillPatternColorID;}
			set{this.fillPatternColorID = value;}
		}
		/// <summary>
		/// Gets or sets the fill color space ID.
		/// </summary>
		public string FillColorSpaceID
		{ 
			get{return this.fillColorSpaceID;}
			set{this.fillColorSpaceID = value;}
		}
		/// <summary>
		/// Gets or sets the line width.
		/// </summary>
		public double LineWidth
		{ 
			get{return this.lineWidth;}
			set{this.lineWidth = value;}
		}

		/// <summary>
		/// Gets or sets the limit for the ratio of the miter length to the line width.
		/// </summary>
		public double MiterLimit
		{ 
			get{return this.miterLimit;}
			set{this.miterLimit = value;}
		}

		/// <summary>
		/// Gets or sets the <see cref="PdfLineCap" /> style used to specify line endings.
		/// </summary>
		public PdfLineCap LineCap
		{ 
			get {return this.lineCap;}
			set {this.lineCap = value;}
		}

		/// <summary>
		/// Gets or sets the <see cref="PdfLineJoin" /> style used to specify pairs of connected lines.
		/// </summary>
		public PdfLineJoin LineJoin
		{ 
			get{return this.lineJoin;}
			set{this.lineJoin = value;}
		}

		///<summary>
		/// Gets or sets the pdf blend mode.
		///</summary>
		public PdfBlendMode BlendMode
		{
			get { return this.blendMode; }
			set { this.blendMode = value; }
		}

		///<summary>
		/// Gets or sets the pdf stroke alpha.
		///</summary>
		public double StrokeAlpha
		{
			get { return this.strokeAlpha; }
			set { this.strokeAlpha = value; }
		}

		///<summary>
		/// Gets or sets the pdf fill alpha.
		///</summary>
		public double FillAlpha
		{
			get { return this.fillAlpha; }
			set { this.fillAlpha = value; }
		}
		/// <summary>
		/// Gets or sets the dash phase.
		/// </summary>
		public double DashPhase
		{ 
			get{return this.dashPhase;}
			set{this.dashPhase = value;}
		}

		/// <summary>
		/// Gets or sets the dash pattern.
		/// </summary>
		public double[] DashPattern
		{ 
			get{return this.dashPattern;}
			set{this.dashPattern = value;}
		}


		/// <summary>
		/// Gets or sets the transformation matrix.
		/// </summary>
		/// <remarks>Articles 4.2.2, page 143 in PDF Reference 1.7.</remarks>
		public PdfMatrix CTM
		{ 
			get{return this.ctm;}
			set{this.ctm = value;}
		}
		
		/// <summary>
		/// Gets or sets the font dictionary.
		/// </summary>
		public PdfCosDictionary FontDictionary
		{
			get {return this.fontDictionary;}
			set {this.fontDictionary = value;}
		}

		/// <summary>
		/// Gets or sets the text font size.
		/// </summary>
		public double FontSize
		{ 
			get {return this.fontSize;}
			set {this.fontSize = value;}
		}

		/// <summary>
		/// Gets or sets the text font dictionary ID.
		/// </summary>
		public string FontDictionaryID
		{ 
			get {return this.fontDictionaryID;}
			set {this.fontDictionaryID = value;}
		}

		/// <summary>
		/// Gets or sets the text matrix.
		/// </summary>
		public PdfMatrix Tm
		{ 
			get {return this.tm;}
			set {this.tm = value;}
		}

		/// <summary>
		/// Gets or sets the text line matrix.
		/// </summary>
		public PdfMatrix Tlm
		{
			get {return this.tlm;}
			set {this.tlm = value;}
		}

		/// <summary>
		/// Gets or sets character spacing.
		/// </summary>
		public double CharacterSpacing
		{ 
			get {return this.characterSpacing;}
			set {this.characterSpacing = value;}
		}

		/// <summary>
		/// Gets or sets word spacing.
		/// </summary>
		public double WordSpacing
		{
			get {return this.wordSpacing;}
			set {this.wordSpacing = value;}
		}

		/// <summary>
		/// Gets or sets horizontal scaling.
		/// </summary>
		public double HorizontalScaling
		{ 
			get {return this.horizontalScaling;}
			set {this.horizontalScaling = value;}
		}

		/// <summary>
		/// Gets or sets text leading.
		/// </summary>
		public double TextLeading
		{
			get {return this.textLeading;}
			set {this.textLeading = value;}
		}

		/// <summary>
		/// Gets or sets text rendering mode.
		/// </summary>
		public PdfTextRenderingMode TextRenderingMode
		{ 
			get {return this.textRenderingMode;}
			set {this.textRenderingMode = value;}
		}

		/// <summary>
		/// Gets or sets text rise.
		/// </summary>
		public double TextRise
		{ 
			get {return this.textRise;}
			set {this.textRise = value;}
		}

		/// <summary>
		/// Gets or sets the clip depth for the graphic state.
		/// </summary>
		public int ClipDepth
		{
			get {return this.clipDepth;}
			set {this.clipDepth = value;}
		}

		/// <summary>
		/// Writes to the stream only the stroke settings of the pen that differ from this state,
		/// then records them here. The next call then compares against what the content already
		/// holds. A null pen writes nothing.
		/// </summary>
		internal void ApplyPen(Stream stream, PdfPen pen, PdfContentStreamContainer container)
		{
			if(pen == null) return;

			if(pen.Color != null)
			{
				string colorSpaceName = "", patternName = null;

				double[] patternPaintColor = null;

				// Pattern colors need a pattern resource name as well as a color space. Uncolored
				// tiling patterns also need a separate paint color and its color space.
				if(pen.Color.ColorSpace.Type == Mivoza.Pdf.Graphics.PdfColorSpaceType.Pattern)
				{
					PdfPattern patternColorID = (pen.Color.ColorSpace as PdfPatternColorSpace).Pattern;

					if(patternColorID is PdfUncoloredTilingPattern)
					{
						PdfPatternPen patternPen = pen as PdfPatternPen;

						// An uncolored pattern has no color of its own, so drawing it without a
						// paint color is rejected here rather than producing content that cannot
						// be painted.
						if(patternPen.UncoloredPatternPaintColor == null)
						{
							throw new System.ArgumentException("The pattern pen uses an uncolored pattern but it does not specify a color for painting the pattern.");
						}

						patternPaintColor = patternPen.UncoloredPatternPaintColor.Components;

						string paintColorSpaceName = container.RegisterColorSpace(patternPen.UncoloredPatternPaintColor.ColorSpace);

						colorSpaceName = container.RegisterColorSpace(pen.Color.ColorSpace);

						PdfPatternColorSpace cs = pen.Color.ColorSpace as PdfPatternColorSpace;

						// Entry 1 of the pattern color space array is set to the name of the paint
						// color's color space. This changes the color space object held by the
						// pen's color, so every pen sharing it sees the change.
						cs.CosArray[1] = new Mivoza.Pdf.Core.Cos.PdfCosName(paintColorSpaceName);
					}
					else
					{
						// Colored patterns use the predefined Pattern color space name, so no
						// resource is registered for the space itself.
						colorSpaceName = "/Pattern";
					}

					// The pattern is registered with the container on every call, even if the
					// color then turns out to be unchanged.
					patternName = container.RegisterPattern(patternColorID);
				}
				else
				{
					colorSpaceName = container.RegisterColorSpace(pen.Color.ColorSpace);
				}

				// Nothing color-related is written when the pen's color already matches the
				// tracked stroke color.
				if(!pen.Color.MatchesComponents(this.strokeColor))
				{
					// The color space switch is written only when the space differs. It comes
					// before the component values, so the components are read in the new space.
					if(!pen.Color.ColorSpace.Equals(this.strokeColorSpace)) ContentStreamBuilder.SetStrokeColorSpace(stream, colorSpaceName);
					
					this.strokeColor = pen.Color.Components;
					this.strokeColorSpace = pen.Color.ColorSpace;

					// Non-pattern colors write their components. Pattern colors write the pattern
					// name, plus paint components only for uncolored patterns.
					if(patternName == null) ContentStreamBuilder.SetStrokeColor(stream, this.strokeColorSpace, this.strokeColor, 0, this.strokeColor.Length);
					else
					{
						if(patternPaintColor == null) ContentStreamBuilder.SetStrokeColorN(stream, this.strokeColorSpace, patternName, null, 0, 0);
						else ContentStreamBuilder.SetStrokeColorN(stream, this.strokeColorSpace, patternName, patternPaintColor, 0, patternPaintColor.Length);
					}
				}
			}

			// This is an exact double comparison, so any difference, however small, writes a new
			// width.
			if(pen.Width != this.lineWidth)
			{
				lineWidth = pen.Width;
				ContentStreamBuilder.SetLineWidth(stream, lineWidth);
			}

			if(pen.LineCap != this.lineCap)
			{
				lineCap = pen.LineCap;
				ContentStreamBuilder.SetLineCap(stream, (int)this.lineCap);
			}

			if(pen.LineJoin != this.lineJoin)
			{
				lineJoin = pen.LineJoin;
				ContentStreamBuilder.SetLineJoin(stream, (int)this.lineJoin);
			}

			// Dash settings are rewritten when the offset differs or the pattern array is a
			// different reference. The arrays' contents are not compared.
			if(pen.DashOffset != this.dashPhase || pen.DashPattern != this.dashPattern)
			{
				dashPhase = pen.DashOffset;
				// The pattern is cloned so that later edits to the pen's array do not silently
				// change the tracked state.
				dashPattern = pen.DashPattern != null ? (double[])pen.DashPattern.Clone() : null;
				ContentStreamBuilder.SetLineDashPattern(stream, dashPattern, this.dashPhase);
			}
		}

		/// <summary>
		/// This is the fill counterpart of the pen overload and follows the same steps against the
		/// fill color and fill color space. A null brush or brush color writes nothing.
		/// </summary>
		internal void ApplyBrush(Stream stream, PdfBrush brush, PdfContentStreamContainer container)
		{
			if(brush == null || brush.Color == null) return;

			string colorSpaceName = "", patternName = null;

			double[] patternPaintColor = null;

			if(brush.Color.ColorSpace.Type == Mivoza.Pdf.Graphics.PdfColorSpaceType.Pattern)
			{
				PdfPattern patternColorID = (brush.Color.ColorSpace as PdfPatternColorSpace).Pattern;

				if(patternColorID is PdfUncoloredTilingPattern)
				{
					PdfPatternBrush patternPen = brush as PdfPatternBrush;

					// Uncolored patterns need a paint color on the brush; without one the fill
					// cannot be expressed.
					if(patternPen.UncoloredPatternPaintColor == null)
					{
						throw new System.ArgumentException("The pattern brush uses an uncolored pattern but it does not specify a color for painting the pattern.");
					}

					patternPaintColor = patternPen.UncoloredPatternPaintColor.Components;

					string paintColorSpaceName = container.RegisterColorSpace(patternPen.UncoloredPatternPaintColor.ColorSpace);

					colorSpaceName = container.RegisterColorSpace(brush.Color.ColorSpace);

					PdfPatternColorSpace cs = brush.Color.ColorSpace as PdfPatternColorSpace;

					// This changes the shared pattern color space, as in the pen overload.
					cs.CosArray[1] = new Mivoza.Pdf.Core.Cos.PdfCosName(paintColorSpaceName);
				}
				else
				{
					colorSpaceName = "/Pattern";
				}

				patternName = container.RegisterPattern(patternColorID);
			}
			else
			{
				colorSpaceName = container.RegisterColorSpace(brush.Color.ColorSpace);
			}

			// Fill output is skipped when the brush color matches the tracked fill color.
			if(!brush.Color.MatchesComponents(this.fillColor))
			{
				if(!brush.Color.ColorSpace.Equals(this.fillColorSpace)) ContentStreamBuilder.SetFillColorSpace(stream, colorSpaceName);
				
				this.fillColor = brush.Color.Components;
				this.fillColorSpace = brush.Color.ColorSpace;

				if(patternName == null) ContentStreamBuilder.SetFillColor(stream, this.fillColorSpace, this.fillColor, 0, this.fillColor.Length);
				else
				{
					if(patternPaintColor == null) ContentStreamBuilder.SetFillColorN(stream, this.fillColorSpace, patternName, null, 0, 0);
					else ContentStreamBuilder.SetFillColorN(stream, this.fillColorSpace, patternName, patternPaintColor, 0, patternPaintColor.Length);
				}
			}
		}

		/// <summary>
		/// Returns the font's /BaseFont name without a subset prefix or leading slash. For example,
		/// "/ABCDEF+Name" and "/Name" both give "Name". With no font dictionary the result is "".
		/// </summary>
		internal string GetBaseFontName()
		{
			string fontDictonaryName = "";

			if(fontDictionary != null)
			{
				fontDictonaryName = fontDictionary.GetKeyValueAsString("/BaseFont", "");

				// Everything up to and including the first '+' is dropped. That also removes the
				// leading slash, so the else branch only handles names without a prefix.
				int subsetEnds = fontDictonaryName.IndexOf("+");
	
				if(subsetEnds >= 0)
				{
					fontDictonaryName = fontDictonaryName.Substring(subsetEnds+1);
				}
				else if(fontDictonaryName.StartsWith("/"))
				{
					fontDictonaryName = fontDictonaryName.Substring(1);
				}
			}

			return fontDictonaryName;
		}

		private PdfPathVisualObject pathVisualObject; 
		private string extGStateName; 

		////Stroke color
		private double[] strokeColor;
		////Stroke color space
		private PdfColorSpace strokeColorSpace;
		////Stroke color space ID
		private string strokeColorSpaceID;
		////Stroke pattern ID
		private string strokePatternColorID;
		////Fill color
		private double[] fillColor;
		////Fill color space
		private PdfColorSpace fillColorSpace;
		////Fill color space ID
		private string fillColorSpaceID;
		////Fill pattern ID
		private string fillPatternColorID;
		////Stroke alpha constant
		private double strokeAlpha;
		////Fill alpha constant
		private double fillAlpha;
		////Line width
		private double lineWidth;
		////Miter limit
		private double miterLimit;
		////Line cap style
		private PdfLineCap lineCap;
		////Line join style
		private PdfLineJoin lineJoin;
		////PdfBlendMode
		private PdfBlendMode blendMode;
		////Dash phase
		private double dashPhase;
		////Dash pattern
		private double[] dashPattern;

		////Current transformation matrix (CTM).
		private PdfMatrix ctm;
		////Pdf font dictionary
		private PdfCosDictionary fontDictionary;
		////Size of text font.
		private double fontSize;

		////Pdf font dictionary ID
		private string fontDictionaryID;
		/////Text matrix (Tm)
		private PdfMatrix tm;
		////Text line matrix (Tlm)
		private PdfMatrix tlm;
		////Character spacing parameter.
		private double characterSpacing;
		////Word spacing parameter.
		private double wordSpacing;
		////Horizontal scaling. Value 1 equals 100% of width.
		private double horizontalScaling;
		////Text leading parameter.
		private double textLeading;
		////Text render mode.
		private PdfTextRenderingMode textRenderingMode;
		////Rise over baseline parameter.
		private double textRise;

		////Clip depth parameter.
		private int clipDepth;
	}

	/// <summary>
	/// Represents a <see cref="PdfPatternColor" /> that is used to fill and stroke graphic paths.
	/// </summary>
	public class PdfPatternBrush : PdfBrush
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="PdfPatternBrush" /> class with <see cref="PdfPatternColor" />.
		/// </summary>
		/// <param name="color">A <see cref="PdfPatternColor" /> that determines the attributes of the brush.</param>
		public PdfPatternBrush(PdfPatternColor color) : base(color) {}

		/// <summary>
		/// Gets or sets a <see cref="PdfPatternColor" /> for the brush.
		/// </summary>
		public override PdfColor Color
		{
			get 
			{ 
				return base.color; 
			}
			set 
			{
				// A pattern brush always holds a non-null pattern color. Hatch and ApplyBrush code
				// casts the color space to a pattern color space relying on this.
				if(value == null) throw new System.ArgumentNullException("Color", "Pattern color cannot be null.");

				if(!(value is PdfPatternColor)) throw new System.ArgumentException("Only a pattern color can be used with a pattern brush.");

				base.color = value;
			}
		}

		/// <summary>
		/// Gets or sets a <see cref="PdfColor" /> that is used for painting the pattern in the uncolored tiling patterns.
		/// </summary>
		public PdfColor UncoloredPatternPaintColor
		{
			get
			{
				return this.uncoloredPatternPaintColor;
			}
			set
			{
				// Null is accepted here. The missing paint color is only reported when an
				// uncolored pattern is drawn.
				if(value is PdfPatternColor) throw new System.ArgumentException("The paint color for an uncolored pattern cannot be another pattern color.");

				this.uncoloredPatternPaintColor = value;
			}
		}
		private PdfColor uncoloredPatternPaintColor;
	}

	/// <summary>
	/// Represents a <see cref="PdfPatternColor" /> that is used to create fill patter from predefined patteren styles.
	/// </summary>
	public class PdfHatchBrush : PdfPatternBrush
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="PdfHatchBrush" /> class.
		/// </summary>
		public PdfHatchBrush() : this(20.0, 20.0) {}

		/// <summary>
		/// Initializes a new instance of the <see cref="PdfHatchBrush" /> class with styles.
		/// </summary>
		/// <param name="style">The hatch style.</param>
		public PdfHatchBrush(PdfHatchBrushStyle style) : this()
		{
			this.Style = style;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PdfHatchBrush" /> class with specified width and height.
		/// </summary>
		/// <param name="width">The width of the tile.</param>
		/// <param name="height">The height of the tile.</param>
		public PdfHatchBrush(double width, double height) : this(width, height, PdfHatchBrushStyle.Cross) {}

		/// <summary>
		/// Initializes a new instance of the <see cref="PdfHatchBrush" /> class with specified width, height and styles.
		/// </summary>
		/// <param name="width">The width of the tile.</param>
		/// <param name="height">The height of the tile.</param>
		/// <param name="style">The hatch style.</param>
		public PdfHatchBrush(double width, double height, PdfHatchBrushStyle style) : base(new PdfPatternColor(new PdfPatternColorSpace(new PdfColoredTilingPattern(width, height))))
		{
			// The tile's colored tiling pattern is created once in the base constructor. Style,
			// pen and background changes redraw into that same pattern.
			this.style = style;
			this.hatchPen = new PdfPen(PdfRgbColor.Black, 1.0);
			this.backgroundBrush = null;

			// This draws the tile immediately, so a new brush is usable without setting any
			// property.
			this.UpdatePattern();
		}

		/// <summary>
		/// Gets or sets the value of hatch style.
		/// </summary>
		public PdfHatchBrushStyle Style
		{
			get{return this.style;}
			set
			{
				// Setting the same style again skips the redraw.
				if(this.style != value)
				{
					this.style = value;
					this.UpdatePattern();
				}
			}
		}

		/// <summary>
		/// Gets or sets the pen for drawing pattern lines.
		/// </summary>
		public PdfPen HatchColor
		{
			get { return this.hatchPen; }
			set 
			{ 
				// The pattern is redrawn on every assignment, even for the same pen. A null pen
				// leaves only the background in the tile.
				this.hatchPen = value;
				this.UpdatePattern();
			}
		}

		/// <summary>
		/// Gets or sets the background brush. Brush can be null.
		/// </summary>
		public PdfBrush HatchBackgroundColor
		{
			get { return this.backgroundBrush; }
			set 
			{ 
				// A null background leaves the tile transparent outside the hatch marks.
				this.backgroundBrush = value;
				this.UpdatePattern();
			}
		}

		/// <summary>
		/// Gets the width of the tile.
		/// </summary>
		public double Width
		{
			get
			{
				// The cast relies on the base color always being a colored tiling pattern, which
				// the constructor guarantees.
				return (((this.color.ColorSpace as PdfPatternColorSpace).Pattern as PdfColoredTilingPattern)).Width;
			}
		}

		/// <summary>
		/// Gets the height of the tile.
		/// </summary>
		public double Height
		{
			get
			{
				return (((this.color.ColorSpace as PdfPatternColorSpace).Pattern as PdfColoredTilingPattern)).Height;
			}
		}

		/// <summary>
		/// Clears the tile's graphics and redraws it from the current style, pen and background.
		/// </summary>
		private void UpdatePattern()
		{
			double width = this.Width, height = this.Height;

			PdfGraphics graphics = (((this.color.ColorSpace as PdfPatternColorSpace).Pattern as PdfColoredTilingPattern)).Graphics;

			// The old drawing must be discarded first, otherwise each change would layer new marks
			// over the previous ones.
			graphics.Reset();

			graphics.GraphicsContainer.RestoreVisualCoordinateSystem();

			// The background is drawn before the hatch marks so that the marks appear on top.
			if(this.backgroundBrush != null) graphics.DrawRectangle(this.backgroundBrush, 0, 0, width, height);

			if(this.hatchPen != null)
			{
				switch(this.style)
				{
					case PdfHatchBrushStyle.Cross:
						this.DrawCross(graphics, width, height);
						break;
					case PdfHatchBrushStyle.DiagonalCross:
						this.DrawDiagonalCross(graphics, width, height);
						break;
					case PdfHatchBrushStyle.ForwardDiagonal:
						this.DrawForwardDiagonal(graphics, width, height);
						break;
					case PdfHatchBrushStyle.BackwardDiagonal:
						this.DrawBackwardDiagonal(graphics, width, height);
						break;
					case PdfHatchBrushStyle.Horizontal:
						this.DrawHorizontal(graphics, width, height);
						break;
					case PdfHatchBrushStyle.Vertical:
						this.DrawVertical(graphics, width, height);
						break;
					case PdfHatchBrushStyle.CheckerBoard:
						this.DrawCheckerBoard(graphics, width, height);
						break;
					case PdfHatchBrushStyle.LargeDiamond:
						this.DrawDiamond(graphics, 0.0, 0.0, width, height);
						break;
					case PdfHatchBrushStyle.SmallDiamond:
						// The small variants use half the tile size, centered. For a 20 by 20 tile
						// the shape spans 5 to 15 on both axes.
						this.DrawDiamond(graphics, width/4.0, height/4.0, width/2.0, height/2.0);
						break;
					case PdfHatchBrushStyle.LargeDisc:
						this.DrawDisc(graphics, 0.0, 0.0, width, height);
						break;
					case PdfHatchBrushStyle.SmallDisc:
						this.DrawDisc(graphics, width/4.0, height/4.0, width/2.0, height/2.0);
						break;
					case PdfHatchBrushStyle.LargeCircle:
						this.DrawCircle(graphics, 0.0, 0.0, width, height);
						break;
					case PdfHatchBrushStyle.SmallCircle:
						this.DrawCircle(graphics, width/4.0, height/4.0, width/2.0, height/2.0);
						break;
				}
			}
		}

		private void DrawCross(PdfGraphics graphics, double width, double height)
		{
			graphics.DrawLine(this.hatchPen, width/2.0, 0, width/2.0, height);

			graphics.DrawLine(this.hatchPen, 0, height/2.0, width, height/2.0);
		}

		private void DrawDiagonalCross(PdfGraphics graphics, double width, double height)
		{
			graphics.DrawLine(this.hatchPen, 0, 0, width, height);

			graphics.DrawLine(this.hatchPen, 0, height, width, 0);
		}

		/// <summary>
		/// Three parallel lines along x + y = 0, h and 2h. The outer two are clipped by the tile,
		/// and together they continue the stroke across tile edges so adjacent tiles join
		/// seamlessly. For a 20 by 20 tile the lines are x + y = 0, 20 and 40.
		/// </summary>
		private void DrawForwardDiagonal(PdfGraphics graphics, double width, double height)
		{
			graphics.DrawLine(this.hatchPen, -width, height, width, -height);

			graphics.DrawLine(this.hatchPen, 0, height, width, 0);

			graphics.DrawLine(this.hatchPen, 0, 2*height, 2*width, 0);
		}

		/// <summary>
		/// Three parallel lines along y = x + h, y = x and y = x - h. The outer lines carry the
		/// diagonal over the tile corners so neighbouring tiles line up.
		/// </summary>
		private void DrawBackwardDiagonal(PdfGraphics graphics, double width, double height)
		{
			graphics.DrawLine(this.hatchPen, -width, 0, width, 2*height);

			graphics.DrawLine(this.hatchPen, 0, 0, width, height);

			graphics.DrawLine(this.hatchPen, 0, -height, 2*width, height);
		}

		private void DrawHorizontal(PdfGraphics graphics, double width, double height)
		{
			graphics.DrawLine(this.hatchPen, 0, height/2.0, width, height/2.0);
		}
		
		private void DrawVertical(PdfGraphics graphics, double width, double height)
		{
			graphics.DrawLine(this.hatchPen, width/2.0, 0, width/2.0, height);
		}

		/// <summary>
		/// Fills the lower-left and upper-right quarters with the pen's color, so repeated tiles
		/// form a checkerboard.
		/// </summary>
		private void DrawCheckerBoard(PdfGraphics graphics, double width, double height)
		{
			PdfBrush brush = null;

			// A pattern color must go into a PdfPatternBrush, because that brush's Color setter is
			// the one that accepts pattern colors.
			if(this.hatchPen.Color is Mivoza.Pdf.Graphics.PdfPatternColor) brush = new PdfPatternBrush(this.hatchPen.Color as PdfPatternColor);
			else brush = new PdfBrush(this.hatchPen.Color);

			graphics.DrawRectangle(brush, 0, 0, width/2.0, height/2.0);
			graphics.DrawRectangle(brush, width/2.0, height/2.0, width/2.0, height/2.0);
		}

		private void DrawDiamond(PdfGraphics graphics, double x, double y, double width, double height)
		{
			PdfBrush brush = null;

			if(this.hatchPen.Color is Mivoza.Pdf.Graphics.PdfPatternColor) brush = new PdfPatternBrush(this.hatchPen.Color as PdfPatternColor);
			else brush = new PdfBrush(this.hatchPen.Color);

			// The diamond's corners are the midpoints of the bounding box's sides, giving a
			// rhombus inscribed in the box.
			PdfPath path = new PdfPath();
			
			path.StartSubpath(x, y+height/2.0);
			path.AddLineTo(x+width/2.0, y);
			path.AddLineTo(x+width, y+height/2.0);
			path.AddLineTo(x+width/2.0, y+height);
			path.CloseSubpath();

			graphics.DrawPath(brush, path);
		}

		private void DrawDisc(PdfGraphics graphics, double x, double y, double width, double height)
		{
			PdfBrush brush = null;
			
			if(this.hatchPen.Color is Mivoza.Pdf.Graphics.PdfPatternColor) brush = new PdfPatternBrush(this.hatchPen.Color as PdfPatternColor);
			else brush = new PdfBrush(this.hatchPen.Color);

			graphics.DrawEllipse(brush, x, y, width, height);
		}

		/// <summary>
		/// Circles are outlined with the hatch pen, while discs are filled with a brush made from
		/// the pen's color.
		/// </summary>
		private void DrawCircle(PdfGraphics graphics, double x, double y, double width, double height)
		{
			graphics.DrawEllipse(this.hatchPen, x, y, width, height);
		}

		private PdfHatchBrushStyle style;
		private PdfPen hatchPen;
		private PdfBrush backgroundBrush;
	}
}
