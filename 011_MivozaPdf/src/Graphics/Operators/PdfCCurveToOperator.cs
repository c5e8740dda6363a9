/*
 * Stores three coordinate pairs for a curve operator and writes them as six real operands. The
 * setters accept any value without checks, and the parameterless constructor leaves all six at
 * zero, so a caller must set every pair before the operator is written.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfCCurveToOperator : PdfContentStreamOperator
	{
		public PdfCCurveToOperator()
			: base(PdfContentStreamOperatorType.CCurveTo)
		{
		}

		public PdfCCurveToOperator(double x1, double y1, double x2, double y2, double x3, double y3)
			: base(PdfContentStreamOperatorType.CCurveTo)
		{
			this.x1 = x1;
			this.y1 = y1;
			this.x2 = x2;
			this.y2 = y2;
			this.x3 = x3;
			this.y3 = y3;
		}

		public double X1
		{
			get
			{
				return this.x1;
			}
			set
			{
				this.x1 = value;
			}
		}
		public double Y1
		{
			get
			{
				return this.y1;
			}
			set
			{
				this.y1 = value;
			}
		}
		public double X2
		{
			get
			{
				return this.x2;
			}
			set
			{
				this.x2 = value;
			}
		}
		public double Y2
		{
			get
			{
				return this.y2;
			}
			set
			{
				this.y2 = value;
			}
		}
		public double X3
		{
			get
			{
				return this.x3;
			}
			set
			{
				this.x3 = value;
			}
		}
		public double Y3
		{
			get
			{
				return this.y3;
			}
			set
			{
				this.y3 = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			// The array fixes the output order x1 y1 x2 y2 x3 y3, and the operands go out before
			// the base WriteTo runs, because PDF content syntax places operands ahead of their
			// operator.
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.x1, this.y1, this.x2, this.y2, this.x3, this.y3 });
			base.WriteTo(stream);
		}

		private double x1;
		private double y1;
		private double x2;
		private double y2;
		private double x3;
		private double y3;
	}
}
