/*
 * Writes an optional list of color components followed by an optional pattern name, both ahead of
 * the base output. Neither property checks its value, and a null part is skipped, so with both
 * null only the base output is written.
 */
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetFillColorNOperator : PdfContentStreamOperator
	{
		public PdfSetFillColorNOperator()
			: base(PdfContentStreamOperatorType.SetFillColorN)
		{
		}

		public PdfSetFillColorNOperator(double[] colorComponents, PdfCosName patternID)
			: base(PdfContentStreamOperatorType.SetFillColorN)
		{
			// The array reference is kept as given, so later changes to the caller's array appear
			// when the operator is written.
			this.colorComponents = colorComponents;
			this.patternID = patternID;
		}

		public double[] ColorComponents
		{
			get
			{
				return this.colorComponents;
			}
			set
			{
				this.colorComponents = value;
			}
		}

		public PdfCosName PatternID
		{
			get
			{
				return this.patternID;
			}
			set
			{
				this.patternID = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (this.colorComponents != null)
			{
				PdfSyntaxWriter.WriteReals(stream, this.colorComponents);
			}

			if (this.patternID != null)
			{
				PdfSyntaxWriter.WriteText(stream, this.patternID.Value);
				stream.WriteByte((byte)' ');
			}

			base.WriteTo(stream);
		}

		private double[] colorComponents;
		private PdfCosName patternID;
	}
}
