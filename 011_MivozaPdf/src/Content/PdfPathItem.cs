/*
 * Represents one segment of a PDF path, such as a move, line, rectangle, Bézier curve or subpath
 * close, as a segment type plus the points it uses. The same points are written out two ways:
 * ToString gives a readable description, and ToPdfOperator gives content-stream operator text.
 * Both pick a format string by segment type and print coordinates with the invariant culture. That
 * keeps the decimal separator a period, which PDF syntax needs, whatever the machine's locale.
 */
using System;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfPathItem
	{
        private PdfPathItemType valuesTyp;
        private PdfPoint[] valuesPoints;

		/// <summary>
		/// Only the type is set here; Points stays null until assigned, and both formatting methods
		/// index into it for every type except CloseSubpath.
		/// </summary>
		internal PdfPathItem(PdfPathItemType type)
		{
			this.valuesTyp = type;
		}

		/// <summary>
		/// Deep copy: each point is rebuilt from its X and Y, so changing the copy's points leaves
		/// the source untouched; a source with null Points gives a copy with null Points.
		/// </summary>
		internal PdfPathItem(PdfPathItem pathItem)
		{
			this.valuesTyp = pathItem.Type;

			if (pathItem.Points != null)
			{
				this.valuesPoints = new PdfPoint[pathItem.Points.Length];

				for (int i = 0; i < this.valuesPoints.Length; i++)
                {
                    this.valuesPoints[i] = new PdfPoint(pathItem.Points[i].X, pathItem.Points[i].Y);
                }
			}
		}
        public PdfPathItemType Type {
            get {
                return this.valuesTyp;
            }
        }
        public PdfPoint[] Points {
            get {
                return this.valuesPoints;
            }
            internal set {
                this.valuesPoints = value;
            }
        }
		/// <summary>
		/// Each case expects a set number of points: one for MoveTo and LineTo, two for Rectangle,
		/// VCurveTo and YCurveTo, three for CCurveTo, none for CloseSubpath. Fewer points throw
		/// IndexOutOfRangeException, and an unlisted type returns null.
		/// </summary>
		public override string ToString()
		{
			string sResult = null;

			switch (this.valuesTyp)
			{
				case PdfPathItemType.MoveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
	MoveToFormat, valuesPoints[0].X, valuesPoints[0].Y);
					break;

				case PdfPathItemType.LineTo:
                    sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
	LineToFormat, valuesPoints[0].X, valuesPoints[0].Y);
					break;

				// A rectangle is stored as two corners, and width and height are derived from
				// them; for corners (10,20) and (110,70) this prints X 10, Y 20, W 100, H 50.
				case PdfPathItemType.Rectangle:
                    sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                                               RectangleFormat, valuesPoints[0].X, valuesPoints[0].Y,
                                               valuesPoints[1].X - valuesPoints[0].X, valuesPoints[1].Y - valuesPoints[0].Y);
					break;

				case PdfPathItemType.CCurveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
						CCurveToFormat, valuesPoints[0].X, valuesPoints[0].Y,
						valuesPoints[1].X, valuesPoints[1].Y,
						valuesPoints[2].X, valuesPoints[2].Y);
					break;

				// In PDF the v operator takes the current point as its first control point, so
				// only the second control point and the end point are stored, matching the X2 and
				// X3 labels.
				case PdfPathItemType.VCurveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
						VCurveToFormat, valuesPoints[0].X, valuesPoints[0].Y,
						valuesPoints[1].X, valuesPoints[1].Y);
					break;

				// The y operator uses the end point as its second control point, so the stored
				// points are the first control point and the end point.
				case PdfPathItemType.YCurveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
						YCurveToFormat, valuesPoints[0].X, valuesPoints[0].Y,
						valuesPoints[1].X, valuesPoints[1].Y);
					break;

				case PdfPathItemType.CloseSubpath:
					sResult = CloseSubpathFormat;
					break;

				default:
					break;
			}

			return sResult;
		}

		/// <summary>
		/// Follows the same switch and point counts as ToString, but each output puts the operands
		/// first and the operator last. For example, MoveTo at (12.5, 3) gives "12.5 3 m".
		/// </summary>
		internal string ToPdfOperator()
		{
			string sResult = null;

			switch (this.valuesTyp)
			{
				case PdfPathItemType.MoveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
						MoveToFormatP, valuesPoints[0].X, valuesPoints[0].Y);
					break;

				case PdfPathItemType.LineTo:
                    sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
	LineToFormatP, valuesPoints[0].X, valuesPoints[0].Y);
					break;

				// Operands are x, y, width and height, as the re operator expects; the height is
				// negative if the second corner lies below the first.
				case PdfPathItemType.Rectangle:
                    sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                                               RectangleFormatP, valuesPoints[0].X, valuesPoints[0].Y,
                                               valuesPoints[1].X - valuesPoints[0].X, valuesPoints[1].Y - valuesPoints[0].Y);
					break;

				case PdfPathItemType.CCurveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
						CCurveToFormatP, valuesPoints[0].X, valuesPoints[0].Y,
						valuesPoints[1].X, valuesPoints[1].Y,
						valuesPoints[2].X, valuesPoints[2].Y);
					break;

				case PdfPathItemType.VCurveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
						VCurveToFormatP, valuesPoints[0].X, valuesPoints[0].Y,
						valuesPoints[1].X, valuesPoints[1].Y);
					break;

				case PdfPathItemType.YCurveTo:
					sResult = string.Format(System.Globalization.CultureInfo.InvariantCulture,
						YCurveToFormatP, valuesPoints[0].X, valuesPoints[0].Y,
						valuesPoints[1].X, valuesPoints[1].Y);
					break;

				case PdfPathItemType.CloseSubpath:
					sResult = CloseSubpathFormatP;
					break;

				default:
					break;
			}

			return sResult;
		}


		////////////// strings
		private string MoveToFormat = "Move to X: {0:0.######} Y: {1:0.######}";
		/// <summary>
		/// The 0.###### pattern prints at most six decimals and drops trailing zeros: 3.0 prints as
		/// "3", 12.50 as "12.5", 1.23456789 as "1.234568".
		/// </summary>
		private string LineToFormat = "Line to X: {0:0.######} Y: {1:0.######}";
		private string RectangleFormat = "Rectangle to X: {0:0.######} Y: {1:0.######} " +
                                                   "W: {2:0.######} H: {3:0.######}";
		private string CCurveToFormat = "Curve to X1: {0:0.######} Y1: {1:0.######} X2: {2:0.######} Y2: {3:0.######} X3: {4:0.######} Y3: {5:0.######}";
		private string VCurveToFormat = "Curve to X2: {0:0.######} Y2: {1:0.######} X3: {2:0.######} Y3: {3:0.######}";
		private string YCurveToFormat = "Curve to X1: {0:0.######} Y1: {1:0.######} X3: {2:0.######} Y3: {3:0.######}";
		private string CloseSubpathFormat = "Close subpath";

		/// <summary>
		/// These content-stream forms carry no labels, only operands and the m, l, re, c, v, y or h
		/// operator, so they can be written straight into a content stream.
		/// </summary>
		private string MoveToFormatP = "{0:0.######} {1:0.######} m";
		private string LineToFormatP = "{0:0.######} {1:0.######} l";
		private string RectangleFormatP = "{0:0.######} {1:0.######} {2:0.######} {3:0.######} re";
		private string CCurveToFormatP = "{0:0.######} {1:0.######} {2:0.######} {3:0.######} " +
                                                             "{4:0.######} {5:0.######} c";
		private string VCurveToFormatP = "{0:0.######} {1:0.######} {2:0.######} {3:0.######} v";
		private string YCurveToFormatP = "{0:0.######} {1:0.######} {2:0.######} {3:0.######} y";
		private string CloseSubpathFormatP = "h";

	}
}
