/*
 * Holds tx and ty for the move-text-position-and-set-leading operator and writes them as two real
 * operands before the base output. Its fields and writing match the plain move-text-position
 * operator; only the operator type passed to the base differs.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfMoveTextPositionSetLeadingOperator : PdfContentStreamOperator
	{
		public PdfMoveTextPositionSetLeadingOperator()
			: base(PdfContentStreamOperatorType.MoveTextPositionSetLeading)
		{
		}

		public PdfMoveTextPositionSetLeadingOperator(double tx, double ty)
			: base(PdfContentStreamOperatorType.MoveTextPositionSetLeading)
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
