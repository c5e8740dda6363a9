/*
 * Holds one coordinate pair for the move-to operator and writes x and y as two real operands
 * before the base output. Apart from the operator type it passes to the base, its code is the same
 * as the line-to operator.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfMoveToOperator : PdfContentStreamOperator
	{
		public PdfMoveToOperator()
			: base(PdfContentStreamOperatorType.MoveTo)
		{
		}

		public PdfMoveToOperator(double x, double y)
			: base(PdfContentStreamOperatorType.MoveTo)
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
