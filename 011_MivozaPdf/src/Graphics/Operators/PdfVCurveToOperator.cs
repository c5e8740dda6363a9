/*
 * Stores a curve segment given only by its second control point and its end point, and writes
 * these four coordinates as reals before the base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfVCurveToOperator : PdfContentStreamOperator
	{
		/// <summary>
		/// No first control point is kept, because for this curve form PDF takes it from the
		/// current point. The path position reached before this operator therefore shapes the
		/// curve.
		/// </summary>
		private double control2X;
		private double control2Y;
		private double endX;
		private double endY;

		public PdfVCurveToOperator()
			: base(PdfContentStreamOperatorType.VCurveTo)
		{
		}

		public PdfVCurveToOperator(double x2, double y2, double x3, double y3)
			: base(PdfContentStreamOperatorType.VCurveTo)
		{
			control2X = x2;
			control2Y = y2;
			endX = x3;
			endY = y3;
		}

		public double X2
		{
			get { return control2X; }
			set
			{
				control2X = value;
			}
		}

		public double Y2
		{
			get { return control2Y; }
			set
			{
				control2Y = value;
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
			PdfSyntaxWriter.WriteReals(stream, new double[] {control2X, control2Y, endX, endY});
			base.WriteTo(stream);
		}

	}
}
