/*
 * Stores a curve segment given by its first control point and its end point, and writes these four
 * coordinates as reals before the base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfYCurveToOperator : PdfContentStreamOperator
	{
		/// <summary>
		/// The second control point is not stored, because for this curve form PDF makes it
		/// coincide with the end point. For example, an end point of (100, 50) also serves as the
		/// second control point.
		/// </summary>
		private double control1X;
		private double control1Y;
		private double endX;
		private double endY;

		public PdfYCurveToOperator()
			: base(PdfContentStreamOperatorType.YCurveTo)
		{
		}

		public PdfYCurveToOperator(double x1, double y1, double x3, double y3)
			: base(PdfContentStreamOperatorType.YCurveTo)
		{
			control1X = x1;
			control1Y = y1;
			endX = x3;
			endY = y3;
		}

		public double X1
		{
			get { return control1X; }
			set
			{
				control1X = value;
			}
		}

		public double Y1
		{
			get { return control1Y; }
			set
			{
				control1Y = value;
			}
		}

		public double X3
		{
			get { return endX; }
			set
			{
				endX = value;
			}
		}

		public double Y3
		{
			get { return endY; }
			set
			{
				endY = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] {control1X, control1Y, endX, endY});
			base.WriteTo(stream);
		}

	}
}
