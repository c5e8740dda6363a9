/*
 * Holds the three components of an RGB stroke color and writes them as three reals, red first,
 * before the base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetRgbStrokeOperator : PdfContentStreamOperator
	{
		private double red;
		private double green;
		private double blue;

		public PdfSetRgbStrokeOperator()
			: base(PdfContentStreamOperatorType.SetRgbStroke)
		{
		}

		public PdfSetRgbStrokeOperator(double r, double g, double b)
			: base(PdfContentStreamOperatorType.SetRgbStroke)
		{
			R = r;
			G = g;
			B = b;

		}

		public double R
		{
			get { return red; }
			// Out-of-range input is pinned to the nearest bound, e.g. 2 becomes 1. The constructor
			// goes through these setters and gets the same clamping.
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
