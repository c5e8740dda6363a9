/*
 * Holds a six-number matrix for the concatenate-matrix operator and writes it as real operands in
 * the order m11 m12 m21 m22 dx dy. No values are checked. The parameterless constructor leaves
 * every entry at zero, which is a degenerate matrix and not the identity, so an identity must be
 * given explicitly as 1, 0, 0, 1, 0, 0.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfConcatenateMatrixOperator : PdfContentStreamOperator
	{
		public PdfConcatenateMatrixOperator()
			: base(PdfContentStreamOperatorType.ConcatenateMatrix)
		{
		}

		public PdfConcatenateMatrixOperator(double m11, double m12, double m21, double m22, double dx, double dy)
			: base(PdfContentStreamOperatorType.ConcatenateMatrix)
		{
			this.m11 = m11;
			this.m12 = m12;
			this.m21 = m21;
			this.m22 = m22;
			this.dx = dx;
			this.dy = dy;
		}

		public double M11
		{
			get
			{
				return this.m11;
			}
			set
			{
				this.m11 = value;
			}
		}
		public double M12
		{
			get
			{
				return this.m12;
			}
			set
			{
				this.m12 = value;
			}
		}
		public double M21
		{
			get
			{
				return this.m21;
			}
			set
			{
				this.m21 = value;
			}
		}
		public double M22
		{
			get
			{
				return this.m22;
			}
			set
			{
				this.m22 = value;
			}
		}
		public double DX
		{
			get
			{
				return this.dx;
			}
			set
			{
				this.dx = value;
			}
		}
		public double DY
		{
			get
			{
				return this.dy;
			}
			set
			{
				this.dy = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			// The operand order follows the stored fields with the dx dy pair last, and all six
			// numbers come before the base output.
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.m11, this.m12, this.m21, this.m22, this.dx, this.dy });
			base.WriteTo(stream);
		}

		private double m11;
		private double m12;
		private double m21;
		private double m22;
		private double dx;
		private double dy;
	}
}
