/*
 * Carries the text leading operand, written as one real ahead of the base output. No range is
 * enforced, so zero or negative leading is kept exactly as given.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetTextLeadingOperator : PdfContentStreamOperator
	{
		private double leading;

		public PdfSetTextLeadingOperator()
			: base(PdfContentStreamOperatorType.SetTextLeading)
		{
		}

		public PdfSetTextLeadingOperator(double textLeading)
			: base(PdfContentStreamOperatorType.SetTextLeading)
		{
			leading = textLeading;
		}

		public double TextLeading
		{
			get { return leading; }
			set
			{
				leading = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] {leading});
			base.WriteTo(stream);
		}

	}
}
