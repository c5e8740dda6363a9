/*
 * Holds a line join style and writes its underlying enum number as one integer operand before the
 * base output. The value is not range-checked, the same as in the line cap operator.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetLineJoinOperator : PdfContentStreamOperator
	{
		public PdfSetLineJoinOperator():base(PdfContentStreamOperatorType.SetLineJoin)
		{
		}

		public PdfSetLineJoinOperator(PdfLineJoin lineJoin):base(PdfContentStreamOperatorType.SetLineJoin)
		{
			this.lineJoin = lineJoin;
		}

		public PdfLineJoin LineJoin
		{
			get
			{
				return this.lineJoin;
			}
			set
			{
				this.lineJoin = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteIntegers(stream, new long[] { (int)this.lineJoin });
			base.WriteTo(stream);
		}

		private PdfLineJoin lineJoin;
	}
}
