/*
 * Stores a Type 3 glyph's width and bounding box and writes all six values as reals before the
 * base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetType3GlyphWidthAndBoundingBoxOperator : PdfContentStreamOperator
	{
		/// <summary>
		/// These fields hold the horizontal and vertical width, followed by the lower-left and
		/// upper-right corners of the box. None are checked, so a box whose lower-left corner lies
		/// above or right of its upper-right corner is kept as given.
		/// </summary>
		private double widthX;
		private double widthY;
		private double lowerLeftX;
		private double lowerLeftY;
		private double upperRightX;
		private double upperRightY;

		public PdfSetType3GlyphWidthAndBoundingBoxOperator()
			: base(PdfContentStreamOperatorType.SetType3GlyphWidthAndBoundingBox)
		{
		}

		public PdfSetType3GlyphWidthAndBoundingBoxOperator(double wx, double wy, double llx, double lly, double urx, double ury)
			:
			base(PdfContentStreamOperatorType.SetType3GlyphWidthAndBoundingBox)
		{
			widthX = wx;
			widthY = wy;
			lowerLeftX = llx;
			lowerLeftY = lly;
			upperRightX = urx;
			upperRightY = ury;
		}

		public double WX
		{
			get { return widthX; }
			set
			{
				widthX = value;
			}
		}

		public double WY
		{
			get { return widthY; }
			set
			{
				widthY = value;
			}
		}

		public double LLX
		{
			get { return lowerLeftX; }
			set
			{
				lowerLeftX = value;
			}
		}

		public double LLY
		{
			get { return lowerLeftY; }
			set
			{
				lowerLeftY = value;
			}
		}

		public double URX
		{
			get { return upperRightX; }
			set
			{
				upperRightX = value;
			}
		}

		public double URY
		{
			get { return upperRightY; }
			set
			{
				upperRightY = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			// Values are written in width, lower-left, upper-right order. For example, a 1000-wide
			// glyph with box (0, 0)-(750, 700) writes 1000 0 0 0 750 700.
			PdfSyntaxWriter.WriteReals(stream, new double[] {widthX, widthY, lowerLeftX, lowerLeftY, upperRightX, upperRightY});
			base.WriteTo(stream);
		}

	}
}
