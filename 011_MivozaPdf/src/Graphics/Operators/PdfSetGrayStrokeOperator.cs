/*
 * Holds one gray stroke level and writes it as a single real operand ahead of the base output.
 * Both the constructor and the G setter clamp the level to 0..1, so -0.5 is stored as 0.0.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetGrayStrokeOperator : PdfContentStreamOperator
	{
		public PdfSetGrayStrokeOperator():base(PdfContentStreamOperatorType.SetGrayStroke)
		{
		}

		public PdfSetGrayStrokeOperator(double g):base(PdfContentStreamOperatorType.SetGrayStroke)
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
