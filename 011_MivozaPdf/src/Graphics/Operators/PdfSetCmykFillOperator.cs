/*
 * Holds the four fill color components c, m, y and k and writes them as real operands in that
 * order before the base output. Each component is kept within 0 to 1.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetCmykFillOperator : PdfContentStreamOperator
	{
		public PdfSetCmykFillOperator()
			: base(PdfContentStreamOperatorType.SetCmykFill)
		{
		}

		public PdfSetCmykFillOperator(double c, double m, double y, double k)
			: base(PdfContentStreamOperatorType.SetCmykFill)
		{
			// The constructor assigns through the properties and not the fields, so its arguments
			// are clamped in the same way.
			this.C = c;
			this.M = m;
			this.Y = y;
			this.K = k;
		}

		public double C
		{
			get
			{
				return this.c;
			}
			set
			{
				// A value below 0 becomes 0 and a value above 1 becomes 1, so 1.5 is stored as 1.0
				// and -0.2 as 0.0.
				this.c = value < 0.0 ? 0.0 : (value > 1.0 ? 1.0 : value);
			}
		}
		public double M
		{
			get
			{
				return this.m;
			}
			set
			{
				this.m = value < 0.0 ? 0.0 : (value > 1.0 ? 1.0 : value);
			}
		}
		public double Y
		{
			get
			{
				return this.y;
			}
			set
			{
				this.y = value < 0.0 ? 0.0 : (value > 1.0 ? 1.0 : value);
			}
		}
		public double K
		{
			get
			{
				return this.k;
			}
			set
			{
				this.k = value < 0.0 ? 0.0 : (value > 1.0 ? 1.0 : value);
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.c, this.m, this.y, this.k });
			base.WriteTo(stream);
		}

		private double c;
		private double m;
		private double y;
		private double k;
	}
}
