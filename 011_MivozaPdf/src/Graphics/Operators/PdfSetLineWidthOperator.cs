/*
 * Holds a line width and writes it as one real operand ahead of the base output. The W setter and
 * the constructor store any value unchanged, including zero and negative values.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetLineWidthOperator : PdfContentStreamOperator
	{
		public PdfSetLineWidthOperator():base(PdfContentStreamOperatorType.SetLineWidth)
		{
		}

		public PdfSetLineWidthOperator(double w):base(PdfContentStreamOperatorType.SetLineWidth)
		{
			this.lineWidth = w;
		}

		public double W
		{
			get
			{
				return this.lineWidth;
			}
			set
			{
				this.lineWidth = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.lineWidth });
			base.WriteTo(stream);
		}

		private double lineWidth;
	}
}
