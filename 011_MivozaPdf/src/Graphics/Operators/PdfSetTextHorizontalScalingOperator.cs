/*
 * Holds the horizontal scaling value of a text operator and writes it as a single real before the
 * base output. The value is stored without any range check.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetTextHorizontalScalingOperator : PdfContentStreamOperator
	{
		private double scaling;

		public PdfSetTextHorizontalScalingOperator()
			: base(PdfContentStreamOperatorType.SetTextHorizontalScaling)
		{
		}

		public PdfSetTextHorizontalScalingOperator(double horizontalScaling)
			: base(PdfContentStreamOperatorType.SetTextHorizontalScaling)
		{
			scaling = horizontalScaling;
		}

		public double HorizontalScaling
		{
			get { return scaling; }
			set
			{
				scaling = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			// The value is wrapped in a one-element array because WriteReals takes an array.
			PdfSyntaxWriter.WriteReals(stream, new double[] {scaling});
			base.WriteTo(stream);
		}
	}
}
