/*
 * Writes a dash array in square brackets followed by the dash phase, both ahead of the base
 * output. Neither value is checked, and the array reference is stored as given.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetLineDashPatternOperator : PdfContentStreamOperator
	{
		public PdfSetLineDashPatternOperator()
			: base(PdfContentStreamOperatorType.SetLineDashPattern)
		{
		}

		public PdfSetLineDashPatternOperator(double[] dashArray, double dashPhase)
			: base(PdfContentStreamOperatorType.SetLineDashPattern)
		{
			this.dashArray = dashArray;
			this.dashPhase = dashPhase;
		}
		public double[] DashArray
		{
			get
			{
				return this.dashArray;
			}
			set
			{
				this.dashArray = value;
			}
		}
		public double DashPhase
		{
			get
			{
				return this.dashPhase;
			}
			set
			{
				this.dashPhase = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			stream.WriteByte((byte)'[');
			// A null array still produces the brackets, giving an empty array, so the phase always
			// follows a well-formed array.
			if (this.dashArray != null)
			{
				PdfSyntaxWriter.WriteReals(stream, this.dashArray);
			}
			stream.WriteByte((byte)']');
			stream.WriteByte((byte)' ');

			PdfSyntaxWriter.WriteReals(stream, new double[] { this.dashPhase });

			base.WriteTo(stream);
		}

		private double[] dashArray;
		private double dashPhase;
	}
}
