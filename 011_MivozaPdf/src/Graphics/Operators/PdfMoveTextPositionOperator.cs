/*
 * Holds a text-position offset as tx and ty and writes them as two real operands ahead of the base
 * output. Neither value is checked, and both stay at zero when the parameterless constructor is
 * used.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfMoveTextPositionOperator : PdfContentStreamOperator
	{
		public PdfMoveTextPositionOperator()
			: base(PdfContentStreamOperatorType.MoveTextPosition)
		{
		}

		public PdfMoveTextPositionOperator(double tx, double ty)
			: base(PdfContentStreamOperatorType.MoveTextPosition)
		{
			this.tx = tx;
			this.ty = ty;
		}

		public double TX
		{
			get
			{
				return this.tx;
			}
			set
			{
				this.tx = value;
			}
		}
		public double TY
		{
			get
			{
				return this.ty;
			}
			set
			{
				this.ty = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.tx, this.ty });
			base.WriteTo(stream);
		}

		private double tx;
		private double ty;
	}
}
