/*
 * Carries the text rise value, written as a single real before the base output. The TextRendering
 * property reads and writes this rise, not a rendering mode.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetTextRiseOperator : PdfContentStreamOperator
	{
		private double rise;

		public PdfSetTextRiseOperator()
			: base(PdfContentStreamOperatorType.SetTextRise)
		{
		}

		public PdfSetTextRiseOperator(double textRise)
			: base(PdfContentStreamOperatorType.SetTextRise)
		{
			rise = textRise;
		}

		public double TextRendering
		{
			get { return rise; }
			set
			{
				rise = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] {rise});
			base.WriteTo(stream);
		}

	}
}
