using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetFlatnessToleranceOperator : PdfContentStreamOperator
	{
		public PdfSetFlatnessToleranceOperator()
			: base(PdfContentStreamOperatorType.SetFlatnessTolerance)
		{
		}

		public PdfSetFlatnessToleranceOperator(double i)
			: base(PdfContentStreamOperatorType.SetFlatnessTolerance)
		{
			this.flatness = i;
		}

		public double I
		{
			get
			{
				return this.flatness;
			}
			set
			{
				// Clamped to 0..100. For example, 150 is stored as 100.
				this.flatness = value < 0.0 ? 0.0 : (value > 100.0 ? 100.0 : value);
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.flatness });
			base.WriteTo(stream);
		}

		private double flatness;
	}
}
