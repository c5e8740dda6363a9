using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents a base class for PDF pattern.
	/// </summary>
	public abstract class PdfPattern
	{
		/// <summary>
		/// Creates a new instance of the PdfPattern class.
		/// </summary>
		protected PdfPattern()
			: base()
		{
		}

		internal virtual PdfCosDictionaryContainer PatternDictionary
		{
			get
			{
				return null;
			}
		}

		/// <summary>
		/// Builds a pattern from its dictionary. Returns null for shading patterns (type 2),
		/// unknown pattern or paint types, and a missing PatternType, which reads as 0.
		/// </summary>
		internal static PdfPattern CreateFromCosDictionary(PdfCosDictionary cosPatternDictionary)
		{
			PdfPattern pattern = null;

			int patternType = cosPatternDictionary.GetKeyValueAsInteger(PdfNames.PatternType, 0);
			switch(patternType)
			{
				// Tiling pattern.
				case 1:
					// A tiling pattern must be a stream. The cast gives null for a plain
					// dictionary.
					PdfFormXObject patternContainer = new PdfFormXObject(cosPatternDictionary as PdfCosStream);

					int paintType = cosPatternDictionary.GetKeyValueAsInteger(PdfNames.PaintType, 0);

					switch(paintType)
					{
						case 1:
							// The 1x1 size is only for construction. The loaded container replaces
							// the generated one, so size and steps come from the document.
							pattern = new PdfColoredTilingPattern(1.0, 1.0);
							((PdfColoredTilingPattern)pattern).PatternContainer = patternContainer;
							break;

						case 2:
							pattern = new PdfUncoloredTilingPattern(1.0, 1.0);
							((PdfUncoloredTilingPattern)pattern).PatternContainer = patternContainer;
							break;
					}
					break;

				// Shading pattern.
				case 2:
					break;
			}

			return pattern;
		}
	}

	/// <summary>
	/// Represents a base class for PDF tiling pattern.
	/// </summary>
	public abstract class PdfTilingPattern : PdfPattern
	{
		/// <summary>
		/// The form XObject that holds the pattern content.
		/// </summary>
		protected PdfFormXObject patternContainer;

		/// <summary>
		/// Gets or sets the new instance of the PdfFormXObject that will be filled to create the PDF tiling pattern.
		/// </summary>
		[System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
		public PdfFormXObject PatternContainer
		{
			get
			{
				return patternContainer;
			}
			set
			{
				patternContainer = value;
			}
		}

		internal override PdfCosDictionaryContainer PatternDictionary
		{
			get
			{
				return patternContainer.ContentStreamContainer;
			}
		}

		/// <summary>
		/// Creates a new instance of the PdfTilingPattern class.
		/// </summary>
		/// <param name="width">Value specifying the width in points.</param>
		/// <param name="height">Value specifying the height in points.</param>
		public PdfTilingPattern(double width, double height)
			: base()
		{
			patternContainer = new PdfFormXObject(width, height);
			// The form XObject is reused as a pattern stream, so Type becomes Pattern and the
			// form's Subtype is removed.
			patternContainer.ContentStreamContainer[PdfNames.Type] = PdfNames.Pattern;
			patternContainer.ContentStreamContainer[PdfNames.Subtype] = null;

			// PatternType 1 marks a tiling pattern. TilingType 1 asks for constant spacing.
			patternContainer.ContentStreamContainer[PdfNames.PatternType] = new PdfCosNumber((double)1);
			patternContainer.ContentStreamContainer[PdfNames.TilingType] = new PdfCosNumber((double)1);

			// Steps default to the cell size, so tiles touch with no gap. A 20x10 cell repeats
			// every 20 points across and 10 up.
			patternContainer.ContentStreamContainer[PdfNames.XStep] = new PdfCosNumber(width);
			patternContainer.ContentStreamContainer[PdfNames.YStep] = new PdfCosNumber(height);
		}

		/// <summary>
		/// Gets the PdfGraphics object that represents the graphics for the PDF document.
		/// </summary>
		public PdfGraphics Graphics
		{
			get
			{
				return this.patternContainer.Graphics;
			}
		}

		/// <summary>
		/// Gets a value specifying the width in points.
		/// </summary>
		public double Width
		{
			get
			{
				return this.patternContainer.Width;
			}
		}

		/// <summary>
		/// Gets a value specifying the height in points.
		/// </summary>
		public double Height
		{
			get
			{
				return patternContainer.Height;
			}
		}

		/// <summary>
		/// Gets or sets a value specifying the horizontal spacing between pattern cells, measured in the pattern coordinate system.
		/// </summary>
		public double XStep
		{
			get
			{
				// Reads 0 when XStep is missing.
				return patternContainer.ContentStreamContainer.GetKeyValueAsNumber("/XStep", 0d);
			}
			set
			{
				patternContainer.ContentStreamContainer[PdfNames.XStep] = new PdfCosNumber(value);
			}
		}

		/// <summary>
		/// Gets or sets a value specifying the vertical spacing between pattern cells, measured in the pattern coordinate system.
		/// </summary>
		public double YStep
		{
			get
			{
				// Reads 0 when YStep is missing.
				return patternContainer.ContentStreamContainer.GetKeyValueAsNumber("/YStep", 0d);
			}
			set
			{
				patternContainer.ContentStreamContainer[PdfNames.YStep] = new PdfCosNumber(value);
			}
		}

		/// <summary>
		/// Gets or sets a value specifying the pattern matrix that maps the pattern's internal coordinate system to the default coordinate system of its parent content stream.
		/// </summary>
		public PdfMatrix Matrix
		{
			get
			{
				PdfMatrix matrix = null;

				PdfCosArray matrixArray = patternContainer.ContentStreamContainer[PdfNames.Matrix] as PdfCosArray;
				if(matrixArray != null)
				{
					// Array order is a b c d e f, the same order the setter writes.
					double[] matrixArrayNumbers = matrixArray.ReadArrayData();
					matrix = new PdfMatrix(matrixArrayNumbers);
				}

				return matrix;
			}
			set
			{
				PdfCosArray cosMatrixArray = null;
				if(value != null)
				{
					// Written as [M11 M12 M21 M22 TX TY], the PDF a b c d e f order.
					double[] dMatrix = new double[6] { value.M11, value.M12, value.M21, value.M22, value.TX, value.TY };

					cosMatrixArray = new PdfCosArray(dMatrix);
				}

				// Setting null removes the Matrix entry, so the getter then returns null.
				patternContainer.ContentStreamContainer[PdfNames.Matrix] = cosMatrixArray;
			}
		}
	}

	/// <summary>
	/// Represents a PDF colored tiling pattern.
	/// </summary>
	public class PdfColoredTilingPattern : PdfTilingPattern
	{
		/// <summary>
		/// Creates a new instance of the PdfColoredTilingPattern class.
		/// </summary>
		/// <param name="width">Value specifying the width in points.</param>
		/// <param name="height">Value specifying the height in points.</param>
		public PdfColoredTilingPattern(double width, double height)
			: base(width, height)
		{
			// PaintType 1 marks a colored pattern, whose content sets its own colors.
			PatternContainer.ContentStreamContainer[PdfNames.PaintType] = new PdfCosNumber((double)1);
		}
	}
}
