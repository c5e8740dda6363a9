/*
 * Holds a line cap style and writes it as one integer operand ahead of the base output. The
 * operand is the enum's underlying number widened to long, and no range check is made on it.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetLineCapOperator : PdfContentStreamOperator
	{
		public PdfSetLineCapOperator()
			: base(PdfContentStreamOperatorType.SetLineCap)
		{
		}

		public PdfSetLineCapOperator(PdfLineCap lineCap)
			: base(PdfContentStreamOperatorType.SetLineCap)
		{
			this.lineCap = lineCap;
		}

		public PdfLineCap LineCap
		{
			get
			{
				return this.lineCap;
			}
			set
			{
				this.lineCap = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteIntegers(stream, new long[] { (int)this.lineCap });
			base.WriteTo(stream);
		}

		private PdfLineCap lineCap;
	}
}
