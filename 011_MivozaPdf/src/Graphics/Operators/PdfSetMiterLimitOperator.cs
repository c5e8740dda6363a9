/*
 * Holds a miter limit and writes it as one real operand ahead of the base output. The M setter and
 * the constructor accept any value without clamping or other checks.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetMiterLimitOperator : PdfContentStreamOperator
	{
		public PdfSetMiterLimitOperator():base(PdfContentStreamOperatorType.SetMiterLimit)
		{
		}

		public PdfSetMiterLimitOperator(double m):base(PdfContentStreamOperatorType.SetMiterLimit)
		{
			this.miterLimit = m;
		}

		public double M
		{
			get
			{
				return this.miterLimit;
			}
			set
			{
				this.miterLimit = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.miterLimit });
			base.WriteTo(stream);
		}

		private double miterLimit;
	}
}
