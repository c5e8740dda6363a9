/*
 * Holds one coordinate pair for the line-to operator and writes it as two real operands, x then y,
 * before the base output. The values are not checked, and unset coordinates stay at zero.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfLineToOperator : PdfContentStreamOperator
	{
		public PdfLineToOperator()
			: base(PdfContentStreamOperatorType.LineTo)
		{
		}

		public PdfLineToOperator(double x, double y)
			: base(PdfContentStreamOperatorType.LineTo)
		{
			this.x = x;
			this.y = y;
		}

		public double X
		{
			get
			{
				return this.x;
			}
			set
			{
				this.x = value;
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
				this.y = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.x, this.y });
			base.WriteTo(stream);
		}

		private double x;
		private double y;
	}
}
