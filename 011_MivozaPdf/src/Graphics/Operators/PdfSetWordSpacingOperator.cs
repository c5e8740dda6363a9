/*
 * Carries the word spacing operand, written as one real ahead of the base output. Any value,
 * including zero or a negative one, is kept as given.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetWordSpacingOperator : PdfContentStreamOperator
	{
		private double spacing;

		public PdfSetWordSpacingOperator()
			: base(PdfContentStreamOperatorType.SetWordSpacing)
		{
		}

		public PdfSetWordSpacingOperator(double wordSpacing)
			: base(PdfContentStreamOperatorType.SetWordSpacing)
		{
			spacing = wordSpacing;
		}

		public double WordSpacing
		{
			get { return spacing; }
			set
			{
				spacing = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] {spacing});
			base.WriteTo(stream);
		}

	}
}
