/*
 * Stores the horizontal and vertical width of a Type 3 glyph and writes them as two reals, X
 * first, before the base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetType3GlyphWidthOperator : PdfContentStreamOperator
	{
		private double widthX;
		private double widthY;

		public PdfSetType3GlyphWidthOperator()
			: base(PdfContentStreamOperatorType.SetType3GlyphWidth)
		{
		}

		public PdfSetType3GlyphWidthOperator(double wx, double wy)
			: base(PdfContentStreamOperatorType.SetType3GlyphWidth)
		{
			widthX = wx;
			widthY = wy;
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

		internal override void WriteTo(Stream stream)
		{
			// For a glyph 600 units wide with no vertical advance, this writes 600 and then 0.
			PdfSyntaxWriter.WriteReals(stream, new double[] {widthX, widthY});
			base.WriteTo(stream);
		}

	}
}
