/*
 * Stores the six numbers of a text matrix and writes them as reals before the base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetTextMatrixOperator : PdfContentStreamOperator
	{
		/// <summary>
		/// These fields hold the matrix entries in the order m11, m12, m21, m22, dx, dy, which is
		/// the a b c d e f operand order of the PDF text matrix.
		/// </summary>
		private double m11Value;
		private double m12Value;
		private double m21Value;
		private double m22Value;
		private double dxValue;
		private double dyValue;

		public PdfSetTextMatrixOperator()
			: base(PdfContentStreamOperatorType.SetTextMatrix)
		{
		}

		public PdfSetTextMatrixOperator(double m11, double m12, double m21, double m22, double dx, double dy)
			: base(PdfContentStreamOperatorType.SetTextMatrix)
		{
			m11Value = m11;
			m12Value = m12;
			m21Value = m21;
			m22Value = m22;
			dxValue = dx;
			dyValue = dy;
		}

		public double M11
		{
			get { return m11Value; }
			set
			{
				m11Value = value;
			}
		}

		public double M12
		{
			get { return m12Value; }
			set
			{
				m12Value = value;
			}
		}

		public double M21
		{
			get { return m21Value; }
			set
			{
				m21Value = value;
			}
		}

		public double M22
		{
			get { return m22Value; }
			set
			{
				m22Value = value;
			}
		}

		public double DX
		{
			get { return dxValue; }
			set
			{
				dxValue = value;
			}
		}

		public double DY
		{
			get { return dyValue; }
			set
			{
				dyValue = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			// The order must not change. For example, the identity matrix moved to (72, 720) is
			// written as 1 0 0 1 72 720.
			PdfSyntaxWriter.WriteReals(stream, new double[] {m11Value, m12Value, m21Value, m22Value, dxValue, dyValue});
			base.WriteTo(stream);
		}

	}
}
