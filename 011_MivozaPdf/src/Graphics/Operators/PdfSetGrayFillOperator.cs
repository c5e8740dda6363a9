/*
 * Holds one gray fill level and writes it as a single real operand before the base output. The G
 * setter clamps the level to 0..1 and the constructor also goes through it, so 1.3 is stored as
 * 1.0.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetGrayFillOperator : PdfContentStreamOperator
	{
		public PdfSetGrayFillOperator():base(PdfContentStreamOperatorType.SetGrayFill)
		{
		}

		public PdfSetGrayFillOperator(double g):base(PdfContentStreamOperatorType.SetGrayFill)
		{
			this.G = g;
		}

		public double G
		{
			get
			{
				return this.gray;
			}
			set
			{
				this.gray = value < 0.0 ? 0.0 : (value > 1.0 ? 1.0 : value);
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.gray });
			base.WriteTo(stream);
		}

		private double gray;
	}
}
