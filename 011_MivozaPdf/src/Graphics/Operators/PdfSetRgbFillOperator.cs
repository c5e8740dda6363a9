/*
 * Holds the three components of an RGB fill color and writes them as reals, in red, green, blue
 * order, before the base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetRgbFillOperator : PdfContentStreamOperator
	{
		private double red;
		private double green;
		private double blue;

		public PdfSetRgbFillOperator()
			: base(PdfContentStreamOperatorType.SetRgbFill)
		{
		}

		public PdfSetRgbFillOperator(double r, double g, double b)
			: base(PdfContentStreamOperatorType.SetRgbFill)
		{
			R = r;
			G = g;
			B = b;
		}

		public double R
		{
			get { return red; }
			// Clamps to 0..1, so 1.5 becomes 1 and -0.2 becomes 0. The constructor assigns through
			// these properties, so its arguments are clamped as well.
			set { red = value < 0 ? 0 : (value > 1 ? 1 : value); }
		}

		public double G
		{
			get { return green; }
			set { green = value < 0 ? 0 : (value > 1 ? 1 : value); }
		}

		public double B
		{
			get { return blue; }
			set { blue = value < 0 ? 0 : (value > 1 ? 1 : value); }
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] {red, green, blue});
			base.WriteTo(stream);
		}
	}
}
