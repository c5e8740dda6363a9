using System;
using System.Collections.Generic;
using System.IO;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl {
	/// <summary>
	/// Represents utility class that provides methods for building content streams.
	/// </summary>
	class ContentStreamBuilder{

		public ContentStreamBuilder(){
		}

		/// <summary>
		/// Method for transform point coordinates by specified angle and center point position.
		/// </summary>
		/// <param name="px">X coordinate of center point.</param>
		/// <param name="py">Y coordinate of center point.</param>
		/// <param name="cx">X coordinate of point.</param>
		/// <param name="cy">Y coordinate of point.</param>
		/// <param name="angle">Angle value.</param>
		/// <param name="tx">X transformed coordinate of point.</param>
		/// <param name="ty">Y transformed coordinate of point.</param>
		internal static void RotatePoint(double px, double py, double cx, double cy, double angle, out double tx, out double ty) {
			// These starting values are always overwritten below; they only satisfy the
			// out-parameter rule.
			tx = cx;
			ty = cy;

			// Distance from the pivot (px, py) to the point stays the same under rotation.
			double radius = Math.Sqrt((cx - px)*(cx - px) + (cy - py)*(cy - py));
			// The Y difference is taken as py - cy, so the angle is measured with Y growing
			// downward. Example: pivot (0,0), point (10,0), angle 90 gives (0,-10).
			double a = Math.Atan2(py - cy, cx - px)*180/Math.PI;
			a += angle;

			// The Y term is subtracted for the same reason: a positive angle turns the point
			// counterclockwise as seen with Y pointing down.
			tx = px + radius*Math.Cos(a*Math.PI/180);
			ty = py - radius*Math.Sin(a*Math.PI/180);
		}

		/// <summary>
		/// Calculates determinant.
		/// </summary>
		/// <param name="m">Matrix.</param>
		/// <returns>Value of determinant.</returns>
		internal static double Determinant(double[] m)
		{
			PdfMatrix d = new PdfMatrix(m);
			return d.Determinant;
		}

		/// <summary>
		/// Builds a matrix that moves the box origin to zero and turns it by the page rotation.
		/// Only 0, 90, 180 and 270 are handled; any other value returns null. boxMatrix is read as
		/// llx, lly, urx, ury.
		/// </summary>
		internal static double[] BoxRotationMatrix(double[] boxMatrix, int rotate)
		{
			double[] m = null;
			switch (rotate)
			{
				case 0:
					m = new double[] { 1, 0, 0, 1, -boxMatrix[0], -boxMatrix[1] };
					break;
				case 90:
					m = new double[] { 0, 1, -1, 0, boxMatrix[3], -boxMatrix[0] };
					break;
				case 180:
					m = new double[] { -1, 0, 0, -1, boxMatrix[2], boxMatrix[3] };
					break;
				case 270:
					m = new double[] { 0, -1, 1, 0, -boxMatrix[1], boxMatrix[2] };
					break;
			}

			return m;
		}

		/// <summary>
		/// Returns true when some part of the polygon is left after clipping it to the rectangle.
		/// </summary>
		internal static bool PolygonOverlapsRectangle(PdfStandardRectangle rectangle, PdfPoint[] points)
		{
			PdfPoint[] p = rectangle.Transform(points);
			return p.Length > 0;
		}

		/// <summary>
		/// Clips the polygon one box edge at a time: top, right, bottom, then left. Each pass takes
		/// the result of the pass before it. boxMatrix[0] is the lower-left corner and boxMatrix[1]
		/// is the upper-right corner. Empty input gives an empty array.
		/// </summary>
		internal static PdfPoint[] ClipPolygon(PdfPoint[] boxMatrix, PdfPoint[] points)
		{
			//top line
			List<PdfPoint> pl2 = ClipTop(boxMatrix[1].Y, new List<PdfPoint>(points));
			//right line
			pl2 = ClipRight(boxMatrix[1].X, pl2);

			//bottom line
			pl2 = ClipBottom(boxMatrix[0].Y, pl2);
			//left line
			pl2 = ClipLeft(boxMatrix[0].X, pl2);

			return pl2.ToArray();
		}

		/// <summary>
		/// Keeps the part of the polygon at or below y. The edge from the last point back to the
		/// first is included, so the polygon is treated as closed.
		/// </summary>
		private static List<PdfPoint> ClipTop(double y, List<PdfPoint> points)
		{
			List<PdfPoint> list = new List<PdfPoint>();
			for (int i = 0; i < points.Count; i++)
			{
				PdfPoint pt = points[i];
				PdfPoint pt2 = (i==points.Count - 1)? points[0] : points[i+1];

				// A point that lies exactly on the line is kept. Only strict crossings add a new
				// point, so no point is added twice.
				if (pt.Y <= y)
				{
					list.Add(pt);
				}

				if ((pt.Y < y && pt2.Y > y) || (pt.Y > y && pt2.Y < y))
				{
					// A vertical edge has no finite slope, so its crossing is taken from its X
					// directly instead of from the line formula.
					if (pt.X == pt2.X)
					{
						list.Add(new PdfPoint(pt.X, y));
					}
					else
					{
						PdfPoint point = IntersectAtY(y, pt, pt2);
						list.Add(point);
					}
				}
			}


			return list;
		}

		/// <summary>
		/// Keeps the part of the polygon at or left of x. It follows the same rules as the top
		/// pass.
		/// </summary>
		private static List<PdfPoint> ClipRight(double x, List<PdfPoint> points)
		{
			List<PdfPoint> list = new List<PdfPoint>();
			for (int i = 0; i < points.Count; i++)
			{
				PdfPoint pt = points[i];
				PdfPoint pt2 = (i == points.Count - 1) ? points[0] : points[i+1];

				if (pt.X <= x)
				{
					list.Add(pt);
				}
				
				if ((pt.X < x && pt2.X > x) || (pt.X > x && pt2.X < x))
				{
					// A horizontal edge crosses x at its own Y; this avoids the line formula for
					// that case.
					if (pt.Y == pt2.Y)
					{
						list.Add(new PdfPoint(x, pt.Y));
					}
					else
					{
						PdfPoint point = IntersectAtX(x, pt, pt2);
						list.Add(point);
					}
				}
			}


			return list;
		}

		/// <summary>
		/// Keeps the part of the polygon at or above y.
		/// </summary>
		private static List<PdfPoint> ClipBottom(double y, List<PdfPoint> points)
		{
			List<PdfPoint> list = new List<PdfPoint>();
			for (int i = 0; i < points.Count; i++)
			{
				PdfPoint pt = points[i];
				PdfPoint pt2 = (i == points.Count - 1) ? points[0] : points[i+1];

				if (pt.Y >= y)
				{
					list.Add(pt);
				}
				
				if ((pt.Y > y && pt2.Y < y) || (pt.Y < y && pt2.Y > y))
				{
					if (pt.X == pt2.X)
					{
						list.Add(new PdfPoint(pt.X, y));
					}
					else
					{
						PdfPoint point = IntersectAtY(y, pt, pt2);
						list.Add(point);
					}
				}
			}

			
			return list;
		}

		/// <summary>
		/// Keeps the part of the polygon at or right of x.
		/// </summary>
		private static List<PdfPoint> ClipLeft(double x, List<PdfPoint> points)
		{
			List<PdfPoint> list = new List<PdfPoint>();
			for (int i = 0; i < points.Count; i++)
			{
				PdfPoint pt = points[i];
				PdfPoint pt2 = (i == points.Count - 1) ? points[0] : points[i+1];

				if (pt.X >= x)
				{
					list.Add(pt);
				}
				
				if ((pt.X < x && pt2.X > x) || (pt.X > x && pt2.X < x))
				{
					if (pt.Y == pt2.Y)
					{
						list.Add(new PdfPoint(x, pt.Y));
					}
					else
					{
						PdfPoint point = IntersectAtX(x, pt, pt2);
						list.Add(point);
					}
				}
			}

			
			return list;
		}

		/// <summary>
		/// Callers only reach this when the edge crosses x strictly, so the two X values differ and
		/// the slope is finite.
		/// </summary>
		private static PdfPoint IntersectAtX(double x, PdfPoint pt, PdfPoint pt2)
		{
			double k, b;
			GetLineCoefficients(pt, pt2, out k, out b);

			PdfPoint point = new PdfPoint();
			point.X = x;
			point.Y = k*x+b;

			return point;
		}

		/// <summary>
		/// The edge crosses y strictly and is not vertical, so k is not zero here.
		/// </summary>
		private static PdfPoint IntersectAtY(double y, PdfPoint pt, PdfPoint pt2)
		{
			double k, b;
			GetLineCoefficients(pt, pt2, out k, out b);

			PdfPoint point = new PdfPoint();
			point.X = (y - b)/k;
			point.Y = y;

			return point;
		}

		/// <summary>
		/// Gives y = k*x + b for the line through both points. Example: (0,1) and (2,5) give k = 2
		/// and b = 1. The X values must differ.
		/// </summary>
		private static void GetLineCoefficients(PdfPoint pt, PdfPoint pt2, out double k, out double b)
		{
			k = (pt2.Y - pt.Y)/(pt2.X - pt.X);
			b = (pt.Y*pt2.X - pt2.Y*pt.X)/(pt2.X - pt.X);
		}

		/// <summary>
		/// Approximates arc.
		/// </summary>
		/// <param name="cx">X Coordinate of center point.</param>
		/// <param name="cy">Y Coordinate of center point.</param>
		/// <param name="hr">Horizontal radius.</param>
		/// <param name="vr">Vertical radius.</param>
		/// <param name="angle">Angle of rotation.</param>
		/// <param name="size">Sweep angle.</param>
		/// <returns>Returns array contains coordinates of points.</returns>
		internal static double[] ArcCurvePoints(double cx, double cy, double hr, double vr, double angle, double size) {
			// An arc is split into equal pieces of at most 90 degrees, because one cubic curve
			// only matches a short arc closely. Example: size 200 gives steps = 3 and dAngle =
			// 66.67.
			double dAngle;
			int steps;
			if (Math.Abs(size) <= 90.0) {
				dAngle = size;
				steps = 1;
			} else {
				steps = (int)Math.Ceiling(Math.Abs(size)/90.0);
				dAngle = size/steps;
			}

			// Each piece takes 8 values: its start point, two control points and its end point.
			var points = new double[4 * steps * 2];
			// hr and vr are the full width and height of the bounding box, so the real radii are
			// their halves.
			double hr1 = hr/2.0;
			double vr1 = vr/2.0;
			// b is half the piece angle in radians (degrees * PI / 360).
			double b = (double)(dAngle*Math.PI/360);

			// 4/3 * (1 - cos b) / sin b equals 4/3 * tan(dAngle/4), the usual control-point length
			// for a circular arc. For 90 degrees this is about 0.5523. When size is 0, this
			// divides 0 by 0 and gives NaN.
			double mnoj = (double)(Math.Abs(4.0/3.0 * ( 1 - Math.Cos(b) ) / Math.Sin(b) ));

			for (int counter = 0; counter < steps; counter++) {
				// (cx, cy) is the top-left corner of the bounding box, so the ellipse centre lies
				// half a width and half a height away.
				double xcentre = cx + hr/2;
				double ycentre = cy + vr/2;

				double cosAlpha1 = (double)Math.Cos( (angle + counter * dAngle)*Math.PI/180);
				double cosAlpha2 = (double)Math.Cos((angle + (counter+1) * dAngle)*Math.PI/180);

				double sinAlpha1 = (double)Math.Sin((angle + counter * dAngle)*Math.PI/180);
				double sinAlpha2 = (double)Math.Sin((angle + (counter + 1) * dAngle)*Math.PI/180);

				// The sign of dAngle sets the sweep direction, so the control points are pushed
				// the other way along the tangent for a negative sweep.
				if (dAngle > 0) {
					points[8*counter] = xcentre + hr1 * cosAlpha1;
					// The Y term is subtracted so that angles run counterclockwise when Y points
					// down.
					points[8*counter + 1] = ycentre - vr1 * sinAlpha1;

					points[8*counter + 2] = xcentre + hr1 * (cosAlpha1 - mnoj * sinAlpha1);
					points[8*counter + 3] = ycentre - vr1 * (sinAlpha1 + mnoj * cosAlpha1);

					points[8*counter + 4] = xcentre + hr1 * (cosAlpha2 + mnoj * sinAlpha2);
					points[8*counter + 5] = ycentre - vr1 * (sinAlpha2 - mnoj * cosAlpha2);

					points[8*counter + 6] = xcentre + hr1 * cosAlpha2;
					points[8*counter + 7] = ycentre - vr1 * sinAlpha2;
				} else {
					points[8*counter] = xcentre + hr1 * cosAlpha1;
					points[8*counter + 1] = ycentre - vr1 * sinAlpha1;

					points[8*counter + 2] = xcentre + hr1 * (cosAlpha1 + mnoj * sinAlpha1);
					points[8*counter + 3] = ycentre - vr1 * (sinAlpha1 - mnoj * cosAlpha1);

					points[8*counter + 4] = xcentre + hr1 * (cosAlpha2 - mnoj * sinAlpha2);
					points[8*counter + 5] = ycentre - vr1 * (sinAlpha2 + mnoj * cosAlpha2);

					points[8*counter + 6] =	xcentre + hr1 * cosAlpha2;
					points[8*counter + 7] = ycentre - vr1 * sinAlpha2;
				}
			}


			return points;
		}

		/// <summary>
		/// Adds transformation matrix to stream. Matrix is calculated to rotatate in on border against center of page.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="x">X coordinate.</param>
		/// <param name="y">Y coordinate.</param>
		/// <param name="width">Width of item.</param>
		/// <param name="height">Height of item.</param>
		/// <param name="pageRotate">Rotate.</param>
		internal static void RotateToPage(Stream stream, double x, double y, double width, double height, int pageRotate) {
			// Maps a top-down layout to PDF space: it translates, rotates for the page, then flips
			// Y with 1 0 0 -1. Rotations other than 0, 90, 180, 270 and -90 write nothing.
			if (pageRotate == 0) {
				PdfSyntaxWriter.WriteText(stream, "1 0 0 1 ");
				PdfSyntaxWriter.WriteReals(stream, x, height);
				PdfSyntaxWriter.WriteText(stream, "cm\n");
				PdfSyntaxWriter.WriteText(stream, "1 0 0 -1 0 0 cm\n");
			}

			if (pageRotate == 90) {
				PdfSyntaxWriter.WriteText(stream, "1 0 0 1 ");
				PdfSyntaxWriter.WriteReals(stream, x, y);
				PdfSyntaxWriter.WriteText(stream, "cm\n");
				PdfSyntaxWriter.WriteText(stream, "0 1 -1 0 0 0 cm\n");
				PdfSyntaxWriter.WriteText(stream, "1 0 0 -1 0 0 cm\n");
			}

			if (pageRotate == 180) {
				PdfSyntaxWriter.WriteText(stream, "1 0 0 1 ");
				PdfSyntaxWriter.WriteReals(stream, width, y);
				PdfSyntaxWriter.WriteText(stream, "cm\n");
				// At 180 only X is mirrored, with no extra Y flip.
				PdfSyntaxWriter.WriteText(stream, "-1 0 0 1 0 0 cm\n");
			}

			if (pageRotate == 270 || pageRotate == -90) {
				PdfSyntaxWriter.WriteText(stream, "1 0 0 1 ");
				PdfSyntaxWriter.WriteReals(stream, width, height);
				PdfSyntaxWriter.WriteText(stream, "cm\n");
				PdfSyntaxWriter.WriteText(stream, "0 -1 1 0 0 0 cm\n");
				PdfSyntaxWriter.WriteText(stream, "1 0 0 -1 0 0 cm\n");
			}
		}

		/// <summary>
		/// Sets line width.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="width">Line width.</param>
		internal static void SetLineWidth(Stream stream, double width) {
			PdfSyntaxWriter.WriteReals(stream, width);
			PdfSyntaxWriter.WriteText(stream, "w\n");
		}

		/// <summary>
		/// Sets miter limit.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="miterLimit">Miter limit.</param>
		internal static void SetMiterLimit(Stream stream, double miterLimit) {
			PdfSyntaxWriter.WriteReals(stream, miterLimit);
			PdfSyntaxWriter.WriteText(stream, "M\n");
		}

		/// <summary>
		/// Sets line cap style.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="cap">Line cap style.</param>
		internal static void SetLineCap(Stream stream, int cap) {
			PdfSyntaxWriter.WriteReals(stream, cap);
			PdfSyntaxWriter.WriteText(stream, "J\n");
		}

		/// <summary>
		/// Sets line join style.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="join">Line join style.</param>
		internal static void SetLineJoin(Stream stream, int join) {
			PdfSyntaxWriter.WriteReals(stream, join);
			PdfSyntaxWriter.WriteText(stream, "j\n");
		}

		/// <summary>
		/// Writes dash line in content stream.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="dash">Array of dash values.</param>
		/// <param name="phase">Phase.</param>
		internal static void SetLineDashPattern(Stream stream, double[] dash, double phase) {
			// A null dash array writes an empty array with phase 0, which gives a solid line.
			if (dash == null) {
				PdfSyntaxWriter.WriteText(stream, "[] 0 d\n");
				return;
			}

			PdfSyntaxWriter.WriteText(stream, "[");
			PdfSyntaxWriter.WriteReals(stream, dash);
			PdfSyntaxWriter.WriteText(stream, "] ");
			PdfSyntaxWriter.WriteReals(stream, phase);
			PdfSyntaxWriter.WriteText(stream, "d\n");
		}

		/// <summary>
		/// Modifies the current transformation matrix.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="cell1x">First matrix value.</param>
		/// <param name="cell1y">Second matrix value.</param>
		/// <param name="cell2x">Third matrix value.</param>
		/// <param name="cell2y">Fourth matrix value.</param>
		/// <param name="cell3x">Horizontal offset.</param>
		/// <param name="cell3y">Vertical offset.</param>
		internal static void ConcatenateMatrix(Stream stream, double cell1x, double cell1y, double cell2x, double cell2y, double cell3x, double cell3y) {
			PdfSyntaxWriter.WriteReals(stream, cell1x, cell1y, cell2x, cell2y, cell3x, cell3y);
			PdfSyntaxWriter.WriteText(stream, "cm\n");
		}

		/// <summary>
		/// Builds node. Searches resource from the content stream dictionary of current page and sets graphics state.
		/// </summary>
		internal static void SetGraphicsState(Stream stream, string name) {
			PdfSyntaxWriter.WriteText(stream, name);
			PdfSyntaxWriter.WriteText(stream, " gs\n");
		}

		/// <summary>
		/// Saves graphics state.
		/// </summary>
		internal static void SaveGraphicsState(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "q\n");
		}

		/// <summary>
		/// Restores graphics state.
		/// </summary>
		internal static void RestoreGraphicsState(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "Q\n");
		}

		/// <summary>
		/// Modifies clippping path by intersecting current path.
		/// </summary>
		internal static void ClipNonzero(Stream stream) {
			// W marks the current path as the clip, and n then ends the path without painting it.
			// A path must be built before this is called.
			PdfSyntaxWriter.WriteText(stream, "W\nn\n");
		}

		/// <summary>
		/// Modifies clippping path by intersecting current path using even odd rule.
		/// </summary>
		internal static void ClipEvenOdd(Stream stream) {
			// Same as above, but uses the even-odd rule for the clip.
			PdfSyntaxWriter.WriteText(stream, "W*\nn\n");
		}
            
		/// <summary>
		/// Builds node of stroke color. Searches resource from the content stream dictionary of current page.
		/// In resource dictionary name is key for color space instance, in color space dictionary default color values must be specified.
		/// If current color space is special and it need more color values, they must be specified in stream.
		/// </summary>
		internal static void SetStrokeColorSpace(Stream stream, string name) {
			PdfSyntaxWriter.WriteText(stream, name);
			PdfSyntaxWriter.WriteText(stream, " CS\n");
		}

		/// <summary>
		/// Builds node of nonstroke color. Searches resource from the content stream dictionary of current page.
		/// In resource dictionary name is key for color space instance, in color space dictionary default color values must be specified.
		/// If current color space is special and it need more color values, they must be specified in stream.
		/// </summary>
		internal static void SetFillColorSpace(Stream stream, string name) {
			PdfSyntaxWriter.WriteText(stream, name);
			PdfSyntaxWriter.WriteText(stream, " cs\n");
		}

		/// <summary>
		/// Sets the stroke color to use for stroke operations.
		/// If stroke color space doesnt have default color, they must be specified in stream.
		/// </summary>
		internal static void SetStrokeColor(Stream stream, PdfColorSpace colorSpace, double[] values, int integers, int charsToSkip) {
			// The operator name comes from the colour space, so the number of values written must
			// match that space.
			PdfSyntaxWriter.WriteReals(stream, values, integers, charsToSkip);
			PdfSyntaxWriter.WriteText(stream, colorSpace.StrokeOperator + "\n");
		}

		/// <summary>
		/// The colour values are written first and the pattern name after them, because SCN expects
		/// the name as its last operand. Either part may be null and is then left out.
		/// </summary>
		internal static void SetStrokeColorN(Stream stream, PdfColorSpace colorSpace, string pattern, double[] values, int integers, int charsToSkip) {
			if (values != null)
			{
				PdfSyntaxWriter.WriteReals(stream, values, integers, charsToSkip);
			}
			if (pattern != null)
			{
				PdfSyntaxWriter.WriteText(stream, pattern+" ");
			}
			PdfSyntaxWriter.WriteText(stream, "SCN\n");
		}

		/// <summary>
		/// Sets the nonstroke color to use for fill color operations.
		/// If fill color space doesnt have default color, they must be specified in stream.
		/// </summary>
		internal static void SetFillColor(Stream stream, PdfColorSpace colorSpace, double[] values, int integers, int charsToSkip) {
			PdfSyntaxWriter.WriteReals(stream, values, integers, charsToSkip);
			PdfSyntaxWriter.WriteText(stream, colorSpace.FillOperator + "\n");
		}

		/// <summary>
		/// Fill counterpart of the stroke version above; the operand order is the same.
		/// </summary>
		internal static void SetFillColorN(Stream stream, PdfColorSpace colorSpace, string pattern, double[] values, int integers, int charsToSkip) {
			if (values != null)
			{
				PdfSyntaxWriter.WriteReals(stream, values, integers, charsToSkip);
			}
			if (pattern != null)
			{
				PdfSyntaxWriter.WriteText(stream, pattern + " ");
			}
			PdfSyntaxWriter.WriteText(stream, "scn\n");
		}

		internal static void StrokePath(Stream stream)
		{
			PdfSyntaxWriter.WriteText(stream, "S\n");
		}


		/// <summary>
		/// Fills path using the nonzero winding rule.
		/// </summary>
		internal static void FillPath(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "f\n");
		}

		/// <summary>
		/// Fills path using the even odd rule.
		/// </summary>
		internal static void FillPathEvenOdd(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "f*\n");
		}

		/// <summary>
		/// Fills, then strokes path using the nonzero winding rule.
		/// </summary>
		internal static void FillStrokePath(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "B\n");
		}

		/// <summary>
		/// Fills, then strokes path using the even odd rule.
		/// </summary>
		internal static void FillStrokePathEvenOdd(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "B*\n");
		}

		/// <summary>
		/// Ends path without filling or stroking.
		/// </summary>
		internal static void EndPath(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "n\n");
		}

		/// <summary>
		/// Paints area defined by shading pattern.
		/// </summary>
		internal static void PaintShading(Stream stream, string name) {
			PdfSyntaxWriter.WriteText(stream, name);
			PdfSyntaxWriter.WriteText(stream, " sh\n");
		}

		/// <summary>
		/// Closes path.
		/// </summary>
		internal static void ClosePath(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "h\n");
		}

		/// <summary>
		/// Begins new subpath at the specified point.
		/// </summary>
		internal static void MoveTo(Stream stream, double x, double y) {
			PdfSyntaxWriter.WriteReals(stream, x, y);
			PdfSyntaxWriter.WriteText(stream, "m\n");
		}

		/// <summary>
		/// Appends straight line segment from the current point to the specified point.
		/// </summary>
		internal static void LineTo(Stream stream, double x, double y) {
			PdfSyntaxWriter.WriteReals(stream, x, y);
			PdfSyntaxWriter.WriteText(stream, "l\n");
		}

		/// <summary>
		/// Appends cubic Bézier curve.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="cell1x">X coordinate of first point.</param>
		/// <param name="cell1y">Y coordinate of first point.</param>
		/// <param name="cell2x">X coordinate of second point.</param>
		/// <param name="cell2y">Y coordinate of second point.</param>
		/// <param name="cell3x">X coordinate of third point.</param>
		/// <param name="cell3y">Y coordinate of third point.</param>
		internal static void CurveTo(Stream stream, double cell1x, double cell1y, double cell2x, double cell2y, double cell3x, double cell3y) {
			PdfSyntaxWriter.WriteReals(stream, cell1x, cell1y, cell2x, cell2y, cell3x, cell3y);
			PdfSyntaxWriter.WriteText(stream, "c\n");
		}

		/// <summary>
		/// Append cubic Bézier arc to current path from current point to specifed point.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="cell2x">Second point X coordinate.</param>
		/// <param name="cell2y">Second point Y coordinate.</param>
		/// <param name="cell3x">Third point X coordinate.</param>
		/// <param name="cell3y">Third point Y coordinate.</param>
		internal static void CurveToV(Stream stream, double cell2x, double cell2y, double cell3x, double cell3y) {
			PdfSyntaxWriter.WriteReals(stream, cell2x, cell2y, cell3x, cell3y);
			PdfSyntaxWriter.WriteText(stream, "v\n");
		}

		/// <summary>
		/// Append cubic Bézier arc to current path from current point to specifed point.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="cell1x">First calculated point X coordinate.</param>
		/// <param name="cell1y">First calculated point Y coordinate.</param>
		/// <param name="cell3x">Third point X coordinate.</param>
		/// <param name="cell3y">Third point Y coordinate.</param>
		internal static void CurveToY(Stream stream, double cell1x, double cell1y, double cell3x, double cell3y) {
			PdfSyntaxWriter.WriteReals(stream, cell1x, cell1y, cell3x, cell3y);
			PdfSyntaxWriter.WriteText(stream, "y\n");
		}

		/// <summary>
		/// Adds path that represents line segment to the content stream.
		/// </summary>
		internal static void AddLine(Stream stream, double s, double x, double width, double height) {
			// The parameters are used by position: (s, x) is the start point and (width, height)
			// is the end point.
			ContentStreamBuilder.MoveTo(stream, s, x);
			ContentStreamBuilder.LineTo(stream, width, height);
		}

		/// <summary>
		/// Adds path that represents rotated rectangle to the content stream.
		/// </summary>
		internal static void AddRotatedRectangle(Stream stream, double x, double y, double width, double height, double angle) {
			// The rectangle turns around its corner (x, y). That corner is not moved, so it is
			// used unrotated.
			double x1, y1;
			ContentStreamBuilder.RotatePoint(x, y, x + width, y, angle, out x1, out y1);
			double x2, y2;
			ContentStreamBuilder.RotatePoint(x, y, x + width, y + height, angle, out x2, out y2);
			double x3, y3;
			ContentStreamBuilder.RotatePoint(x, y, x, y + height, angle, out x3, out y3);

			ContentStreamBuilder.MoveTo(stream, x, y);
			ContentStreamBuilder.LineTo(stream, x1, y1);
			ContentStreamBuilder.LineTo(stream, x2, y2);
			ContentStreamBuilder.LineTo(stream, x3, y3);

			ContentStreamBuilder.ClosePath(stream);
		}

		/// <summary>
		/// Adds path that represents rotated rounded rectangle to the content stream.
		/// </summary>
		internal static void AddRoundedRectangle(Stream stream, double x, double y, double width, double height, double rx, double ry, double angle) {
			// The corner midpoints m1 to m8 are computed from the unrotated corners, so they must
			// be set before the corners are rotated below.
			double cell1x = x;
			double cell1y = y;

			double cell2x = x + width;
			double cell2y = y;

			double cell3x = x + width;
			double cell3y = y + height;

			double cell4x = x;
			double cell4y = y + height;

			// The corners are inset by rx/2 and ry/2, so rx and ry act as full corner widths.
			double m1x = cell1x + rx / 2;
			double m1y = cell1y;

			double m2x = cell2x - rx / 2;
			double m2y = cell2y;

			double m3x = cell2x;
			double m3y = cell2y + ry / 2;

			double m4x = cell3x;
			double m4y = cell3y - ry / 2;

			double m5x = cell3x - rx / 2;
			double m5y = cell3y;

			double m6x = cell4x + rx / 2;
			double m6y = cell4y;

			double m7x = cell4x;
			double m7y = cell4y - ry / 2;

			double m8x = cell1x;
			double m8y = cell1y + ry / 2;

			ContentStreamBuilder.RotatePoint(x, y, cell2x, cell2y, angle, out cell2x, out cell2y);
			ContentStreamBuilder.RotatePoint(x, y, cell3x, cell3y, angle, out cell3x, out cell3y);
			ContentStreamBuilder.RotatePoint(x, y, cell4x, cell4y, angle, out cell4x, out cell4y);

			ContentStreamBuilder.RotatePoint(x, y, m1x, m1y, angle, out m1x, out m1y);
			ContentStreamBuilder.RotatePoint(x, y, m2x, m2y, angle, out m2x, out m2y);
			ContentStreamBuilder.RotatePoint(x, y, m3x, m3y, angle, out m3x, out m3y);
			ContentStreamBuilder.RotatePoint(x, y, m4x, m4y, angle, out m4x, out m4y);
			ContentStreamBuilder.RotatePoint(x, y, m5x, m5y, angle, out m5x, out m5y);
			ContentStreamBuilder.RotatePoint(x, y, m6x, m6y, angle, out m6x, out m6y);
			ContentStreamBuilder.RotatePoint(x, y, m7x, m7y, angle, out m7x, out m7y);
			ContentStreamBuilder.RotatePoint(x, y, m8x, m8y, angle, out m8x, out m8y);

			ContentStreamBuilder.MoveTo(stream, m1x, m1y);
			ContentStreamBuilder.LineTo(stream, m2x, m2y);
			// The y operator uses the corner as its first control point and ends on the midpoint,
			// which rounds the corner.
			ContentStreamBuilder.CurveToY(stream, cell2x, cell2y, m3x, m3y);
			ContentStreamBuilder.LineTo(stream, m4x, m4y);
			ContentStreamBuilder.CurveToY(stream, cell3x, cell3y, m5x, m5y);
			ContentStreamBuilder.LineTo(stream, m6x, m6y);
			ContentStreamBuilder.CurveToY(stream, cell4x, cell4y, m7x, m7y);
			ContentStreamBuilder.LineTo(stream, m8x, m8y);
			// cell1 is never rotated because it is the pivot. The path ends at m1, where it
			// started, but no close operator is written.
			ContentStreamBuilder.CurveToY(stream, cell1x, cell1y, m1x, m1y);
		}

		/// <summary>
		/// Adds path that represents rotated rounded rectangle with elliptic corners to the content stream.
		/// </summary>
		internal static void AddEllipticRoundedRectangle(Stream stream, double x, double y, double width, double height, double rx, double ry, double arcAngle) {
			// 0.55 is close to the 0.5523 control-point factor for a quarter circle.
			double t = 0.55;
			double hrx = rx/2;
			double hry = ry/2;

			double cell1x = x + hrx;
			double cell1y = y;

			double cell2x = x + width - hrx;
			double cell2y = y;

			double cell3x = cell2x + t*hrx; //first arc
			double cell3y = y;

			double cell4x = x + width;
			double cell4y = y + hry - t*hry;

			double cell5x = x + width;
			double cell5y = y + hry;

			double cell6x = x + width;
			double cell6y = y + height - hry;

			double cell7x = x + width; //second arc
			double cell7y = cell6y + t*hry;

			double cell8x = x + width - hrx + t*hrx;
			double cell8y = y + height;

			double cell9x = x + width - hrx;
			double cell9y = y + height;

			double cell10x = x + hrx;
			double cell10y = y + height;

			double cell11x = cell10x - t*hrx; //third arc
			double cell11y = y + height;

			double cell12x = x;
			double cell12y = y + height - hry + t*hry;

			double cell13x = x;
			double cell13y = y + height - hry;

			double cell14x = x;
			double cell14y = y + hry;

			double cell15x = x; //fourth arc
			double cell15y = y + hry - t*hry;

			double cell16x = x + hrx - t*hrx;
			double cell16y = y;

			// cell17 copies the start point before rotation and is then rotated the same way, so
			// the last arc ends exactly where the path began.
			double cell17x = cell1x;
			double cell17y = cell1y;

			ContentStreamBuilder.RotatePoint(x, y, cell1x, cell1y, arcAngle, out cell1x, out cell1y);
			ContentStreamBuilder.RotatePoint(x, y, cell2x, cell2y, arcAngle, out cell2x, out cell2y);
			ContentStreamBuilder.RotatePoint(x, y, cell3x, cell3y, arcAngle, out cell3x, out cell3y);
			ContentStreamBuilder.RotatePoint(x, y, cell4x, cell4y, arcAngle, out cell4x, out cell4y);
			ContentStreamBuilder.RotatePoint(x, y, cell5x, cell5y, arcAngle, out cell5x, out cell5y);
			ContentStreamBuilder.RotatePoint(x, y, cell6x, cell6y, arcAngle, out cell6x, out cell6y);
			ContentStreamBuilder.RotatePoint(x, y, cell7x, cell7y, arcAngle, out cell7x, out cell7y);
			ContentStreamBuilder.RotatePoint(x, y, cell8x, cell8y, arcAngle, out cell8x, out cell8y);
			ContentStreamBuilder.RotatePoint(x, y, cell9x, cell9y, arcAngle, out cell9x, out cell9y);
			ContentStreamBuilder.RotatePoint(x, y, cell10x, cell10y, arcAngle, out cell10x, out cell10y);
			ContentStreamBuilder.RotatePoint(x, y, cell11x, cell11y, arcAngle, out cell11x, out cell11y);
			ContentStreamBuilder.RotatePoint(x, y, cell12x, cell12y, arcAngle, out cell12x, out cell12y);
			ContentStreamBuilder.RotatePoint(x, y, cell13x, cell13y, arcAngle, out cell13x, out cell13y);
			ContentStreamBuilder.RotatePoint(x, y, cell14x, cell14y, arcAngle, out cell14x, out cell14y);
			ContentStreamBuilder.RotatePoint(x, y, cell15x, cell15y, arcAngle, out cell15x, out cell15y);
			ContentStreamBuilder.RotatePoint(x, y, cell16x, cell16y, arcAngle, out cell16x, out cell16y);
			ContentStreamBuilder.RotatePoint(x, y, cell17x, cell17y, arcAngle, out cell17x, out cell17y);

			//top
			ContentStreamBuilder.MoveTo(stream, cell1x, cell1y);
			ContentStreamBuilder.LineTo(stream, cell2x, cell2y);

			ContentStreamBuilder.CurveTo(stream, cell3x, cell3y, cell4x, cell4y, cell5x, cell5y); //first arc

			//right
			ContentStreamBuilder.LineTo(stream, cell6x, cell6y);

			ContentStreamBuilder.CurveTo(stream, cell7x, cell7y, cell8x, cell8y, cell9x, cell9y); //second arc

			//bottom
			ContentStreamBuilder.LineTo(stream, cell10x, cell10y);

			ContentStreamBuilder.CurveTo(stream, cell11x, cell11y, cell12x, cell12y, cell13x, cell13y); //third arc

			//left
			ContentStreamBuilder.LineTo(stream, cell14x, cell14y);

			ContentStreamBuilder.CurveTo(stream, cell15x, cell15y, cell16x, cell16y, cell17x, cell17y); //fourth arc
		}

		/// <summary>
		/// Adds closed polygon path to the content stream.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="points">Coordinates of polygon points.</param>
		internal static void AddPolygon(Stream stream, double[] points) {
			// The array holds x,y pairs. It needs at least one pair and an even length, or the
			// loop reads past its end.
			ContentStreamBuilder.MoveTo(stream, points[0], points[1]);

			for (int i = 2; i < points.Length; i+=2) {
				ContentStreamBuilder.LineTo(stream, points[i], points[i+1]);
			}

			ContentStreamBuilder.ClosePath(stream);
		}

		/// <summary>
		/// Adds several closed polygon paths to the content stream.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="segmentsOfPoints">Coordinates of points of each polygon.</param>
		internal static void AddPolygons(Stream stream, double[][] segmentsOfPoints) {
			for (int i = 0; i < segmentsOfPoints.Length; i++) {
				ContentStreamBuilder.AddPolygon(stream, segmentsOfPoints[i]);
			}
		}

		/// <summary>
		/// Adds ellipse to content stream.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="x">X coordinates.</param>
		/// <param name="y">Y coordinates.</param>
		/// <param name="width">Width.</param>
		/// <param name="height">Height.</param>
		/// <param name="angle">Angle of rotation.</param>
		internal static void AddEllipse(Stream stream, double x, double y, double width, double height, double angle) {
			// (x, y) is the top-left corner of the bounding box, and rotation turns around that
			// corner, not the centre. The path starts at the right middle and draws four quarter
			// curves counterclockwise with Y down.
			double t = 0.55;

			double cell1x = x + width;
			double cell1y = y + height/2;

			double cell2x = x + width;
			double cell2y = y + height/2 + t*height/2;

			double cell3x = x + width/2 + t*width/2;
			double cell3y = y + height;

			double cell4x = x + width/2;
			double cell4y = y + height;

			double cell5x = x + width/2 - t*width/2;
			double cell5y = y + height;

			double cell6x = x ;
			double cell6y = y + height/2 + t*height/2;

			double cell7x = x;
			double cell7y = y + height/2;

			double cell8x = x;
			double cell8y = y + height/2 - t*height/2;

			double cell9x = x + width/2 - t*width/2;
			double cell9y = y;

			double cell10x= x + width/2;
			double cell10y = y;

			double cell11x = x + width/2 + t*width/2;
			double cell11y = y;

			double cell12x = x + width;
			double cell12y = y + height/2 - t*height/2;

			double cell13x = x + width;
			double cell13y = y + height/2;

			ContentStreamBuilder.RotatePoint(x, y, cell1x, cell1y, angle, out cell1x, out cell1y);
			ContentStreamBuilder.RotatePoint(x, y, cell2x, cell2y, angle, out cell2x, out cell2y);
			ContentStreamBuilder.RotatePoint(x, y, cell3x, cell3y, angle, out cell3x, out cell3y);
			ContentStreamBuilder.RotatePoint(x, y, cell4x, cell4y, angle, out cell4x, out cell4y);
			ContentStreamBuilder.RotatePoint(x, y, cell5x, cell5y, angle, out cell5x, out cell5y);
			ContentStreamBuilder.RotatePoint(x, y, cell6x, cell6y, angle, out cell6x, out cell6y);
			ContentStreamBuilder.RotatePoint(x, y, cell7x, cell7y, angle, out cell7x, out cell7y);
			ContentStreamBuilder.RotatePoint(x, y, cell8x, cell8y, angle, out cell8x, out cell8y);
			ContentStreamBuilder.RotatePoint(x, y, cell9x, cell9y, angle, out cell9x, out cell9y);
			ContentStreamBuilder.RotatePoint(x, y, cell10x, cell10y, angle, out cell10x, out cell10y);
			ContentStreamBuilder.RotatePoint(x, y, cell11x, cell11y, angle, out cell11x, out cell11y);
			ContentStreamBuilder.RotatePoint(x, y, cell12x, cell12y, angle, out cell12x, out cell12y);
			ContentStreamBuilder.RotatePoint(x, y, cell13x, cell13y, angle, out cell13x, out cell13y);

			ContentStreamBuilder.MoveTo(stream, cell1x, cell1y);
			ContentStreamBuilder.CurveTo(stream, cell2x, cell2y, cell3x, cell3y, cell4x, cell4y);
			ContentStreamBuilder.CurveTo(stream, cell5x, cell5y, cell6x, cell6y, cell7x, cell7y);
			ContentStreamBuilder.CurveTo(stream, cell8x, cell8y, cell9x, cell9y, cell10x, cell10y);
			// The last curve ends on the start point; no close operator is written.
			ContentStreamBuilder.CurveTo(stream, cell11x, cell11y, cell12x, cell12y, cell13x, cell13y);
		}


		/// <summary>
		/// Approximates arc.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="cx">X Coordinate of center point.</param>
		/// <param name="cy">Y Coordinate of center point.</param>
		/// <param name="hr">Horizontal radius.</param>
		/// <param name="vr">Vertical radius.</param>
		/// <param name="angle">Start angle.</param>
		/// <param name="size">Sweep angle.</param>
		/// <param name="rotation">Angle of rotation.</param>
		/// <param name="state">Path mode: 0 open arc, 1 closed pie, 2 closed chord.</param>
		internal static void AddArc(Stream stream, double cx, double cy, double hr, double vr, double angle, double size, double rotation, int state) {
			// The arc is split into pieces the same way as in ArcCurvePoints, but each piece is
			// written out as it is computed.
			double dAngle;
			int steps;
			if (Math.Abs(size) <= 90.0) {
				dAngle = size;
				steps = 1;
			} else {
				steps = (int)Math.Ceiling(Math.Abs(size)/90.0);
				dAngle = size / steps;
			}

			double hr1 = hr/2.0;
			double vr1 = vr/2.0;
			double b = (double)(dAngle*Math.PI/360);

			double mnoj = (double)(Math.Abs(4.0/3.0 * ( 1 - Math.Cos(b) ) / Math.Sin(b) ));

			bool first = true;

			for (int counter = 0; counter < steps; counter++) {
				double xcentre = cx + hr/2;
				double ycentre = cy + vr/2;

				double cosAlpha1 = (double)Math.Cos( (angle + counter * dAngle)*Math.PI/180);
				double cosAlpha2 = (double)Math.Cos((angle + (counter+1) * dAngle)*Math.PI/180);

				double sinAlpha1 = (double)Math.Sin((angle + counter * dAngle)*Math.PI/180);
				double sinAlpha2 = (double)Math.Sin((angle + (counter + 1) * dAngle)*Math.PI/180);

				double[] points = null;
				if (dAngle > 0) {
					points = new double[] {
						xcentre + hr1 * cosAlpha1,
						ycentre - vr1 * sinAlpha1,

						xcentre + hr1 * (cosAlpha1 - mnoj * sinAlpha1),
						ycentre - vr1 * (sinAlpha1 + mnoj * cosAlpha1),

						xcentre + hr1 * (cosAlpha2 + mnoj * sinAlpha2),
						ycentre - vr1 * (sinAlpha2 - mnoj * cosAlpha2),

						xcentre + hr1 * cosAlpha2,
						ycentre - vr1 * sinAlpha2
					};
				} else {
					points = new double[] {
						xcentre + hr1 * cosAlpha1,
						ycentre - vr1 * sinAlpha1,

						xcentre + hr1 * (cosAlpha1 + mnoj * sinAlpha1),
						ycentre - vr1 * (sinAlpha1 - mnoj * cosAlpha1),

						xcentre + hr1 * (cosAlpha2 - mnoj * sinAlpha2),
						ycentre - vr1 * (sinAlpha2 + mnoj * cosAlpha2),

						xcentre + hr1 * cosAlpha2,
						ycentre - vr1 * sinAlpha2
					};
				}

				// Rotation turns around (cx, cy), the box corner. The centre is rotated too, so
				// that a pie can start from it.
				ContentStreamBuilder.RotatePoint(cx, cy, xcentre, ycentre, rotation, out xcentre, out ycentre);
				ContentStreamBuilder.RotatePoint(cx, cy, points[0], points[1], rotation, out points[0], out  points[1]);
				ContentStreamBuilder.RotatePoint(cx, cy, points[2], points[3], rotation, out points[2], out  points[3]);
				ContentStreamBuilder.RotatePoint(cx, cy, points[4], points[5], rotation, out points[4], out  points[5]);
				ContentStreamBuilder.RotatePoint(cx, cy, points[6], points[7], rotation, out points[6], out  points[7]);

				// Only the first piece sets the current point. The later pieces continue from the
				// end of the piece before. A state other than 0, 1 or 2 writes no start point.
				if (first) {
					switch (state) {
						case 0:
						case 2:
							ContentStreamBuilder.MoveTo(stream, points[0], points[1]);
							break;
						case 1:
							// A pie starts at the centre and draws a line to the arc start, so the
							// closing line below goes back to the centre.
							ContentStreamBuilder.MoveTo(stream, xcentre, ycentre);
							ContentStreamBuilder.LineTo(stream, points[0], points[1]);
							break;
					}

					first = false;
				}
				
				ContentStreamBuilder.CurveTo(stream, points[2], points[3], points[4], points[5], points[6], points[7]);
			}

			// A pie closes back to the centre; a chord closes straight from the arc end to the arc
			// start.
			if (state == 1 || state == 2)
				ContentStreamBuilder.ClosePath(stream);
		}

		/// <summary>
		/// Appends Bézier curve and attach end.
		/// </summary>
		internal static void AddArcCurve(Stream stream, double cx, double cy, double cell1x, double cell1y, double cell2x, double cell2y, double m, double n) {
			ContentStreamBuilder.MoveTo(stream, cx, cy);
			ContentStreamBuilder.CurveTo(stream, cell1x, cell1y, cell2x, cell2y, m, n);
		}

		/// <summary>
		/// Adds cubic Bezier curve to the content stream. Current point is the point from first tupple. In each tupple first pair of coordinates are points and second pair is local veweporint.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="points">Points and viewpoints.</param>
		internal static void AddCurves(Stream stream, double[] points) {
			// The layout is one start pair followed by groups of six values, so the length must be
			// 2 + 6n.
			ContentStreamBuilder.MoveTo(stream, points[0], points[1]);

			for (int i = 2; i < points.Length; i+=6) {
				ContentStreamBuilder.CurveTo(stream, points[i], points[i+1], points[i+2], points[i+3], points[i+4], points[i+5]);
			}

			ContentStreamBuilder.ClosePath(stream);
		}
		
		/// <summary>
		/// Draws XObject.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="name">Name of XObject.</param>
		/// <param name="x">X coordinate of point.</param>
		/// <param name="y">Y coordinate of point.</param>
		/// <param name="width">Width.</param>
		/// <param name="height">Height.</param>
		/// <param name="angle">Angle.</param>
		/// <param name="kx">Horizontal factor.</param>
		/// <param name="ky">Vertical factor.</param>
		/// <param name="flipH">Flip horizontal.</param>
		/// <param name="flipV">Flip vertical.</param>
		internal static void DrawXObject(Stream stream, string name, double x, double y, double width, double height, 
			double angle, double kx, double ky, int flipH, int flipV) {

			// The angle is negated so that the matrix below turns the same way as RotatePoint
			// does.
			angle = -angle;
			double sinAngle = Math.Sin(Math.PI*angle/180);
			double cosAngle = Math.Cos(Math.PI*angle/180);
			// The default origin is the image's far edge along height, because the second matrix
			// mirrors Y.
			double xx = x - height*sinAngle;
			double yy = y + height*cosAngle;

			// When a flip is set, the origin moves to a different rotated corner. This keeps the
			// mirrored image inside the same box.
			if (flipH == -1 && flipV == -1) {
				ContentStreamBuilder.RotatePoint(x, y, x + width, y, -angle, out xx, out yy);
			} else if (flipH == -1) {
				xx = x;
				yy = y;
			} else if (flipV == -1) {
				ContentStreamBuilder.RotatePoint(x, y, x + width, y + height, -angle, out xx, out yy);				
			}

			// q and Q wrap the two cm operators so they do not affect what is drawn afterwards.
			PdfSyntaxWriter.WriteText(stream, "q\n");
			PdfSyntaxWriter.WriteReals(stream, cosAngle, sinAngle, -sinAngle, cosAngle, xx, yy);
			PdfSyntaxWriter.WriteText(stream, "cm\n");
			// The scale factors are multiplied by the flip signs. The minus on the Y scale turns
			// the image upright in a Y-down layout.
			PdfSyntaxWriter.WriteReals(stream, kx*flipV, 0, 0, -ky*flipH, 0, 0);
			PdfSyntaxWriter.WriteText(stream, "cm\n");

			PdfSyntaxWriter.WriteText(stream, name + " Do\nQ\n");
		}

		/// <summary>
		/// The order BT, Tm/Tr, Tf, TJ, ET is required; text operators are only valid between BT
		/// and ET.
		/// </summary>
		internal static void DrawText(Stream stream, byte[] charBytes, string fontName, double fontSize, int rendering, double x, double y, double angle)
		{
			ContentStreamBuilder.BeginText(stream, rendering, x, y, angle);
			ContentStreamBuilder.SetTextFont(stream, fontName, fontSize);
			ContentStreamBuilder.ShowText(stream, charBytes);
			ContentStreamBuilder.EndText(stream);
		}

		internal static void BeginText(Stream stream, int rendering, double x, double y, double angle) {
			angle = -angle;
			double sinAngle = Math.Sin(Math.PI*angle/180);
			double cosAngle = Math.Cos(Math.PI*angle/180);

			PdfSyntaxWriter.WriteText(stream, "BT\n");
			// With the matrix (cos, sin, sin, -cos), Y is mirrored so that text is upright in a
			// Y-down layout. Angle 0 gives 1 0 0 -1 x y.
			PdfSyntaxWriter.WriteReals(stream, cosAngle, sinAngle, sinAngle, -cosAngle, x, y);
			PdfSyntaxWriter.WriteText(stream, "Tm\n");
			PdfSyntaxWriter.WriteText(stream, rendering + " Tr\n");
		}

		internal static void SetTextRendering(Stream stream, int rendering) {
			PdfSyntaxWriter.WriteIntegers(stream, new long[] { rendering });
			PdfSyntaxWriter.WriteText(stream, "Tr\n");
		}

		/// <summary>
		/// Paints encoded string.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="charBytes">Encoded strings.</param>
		internal static void ShowText(Stream stream, byte[] charBytes) {
			// The bytes are written between '[' and ']' without change, so charBytes must already
			// hold valid TJ array items.
			stream.WriteByte((byte)0x5b);
			stream.Write(charBytes, 0, charBytes.Length);
			stream.WriteByte((byte)0x5d);

			PdfSyntaxWriter.WriteText(stream, " TJ\n");
		}

		/// <summary>
		/// Sets the word spacing parameter in content stream.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="spacing">Spacing between words.</param>
		internal static void SetWordSpacing(Stream stream, double spacing) {
			PdfSyntaxWriter.WriteReals(stream, spacing);
			PdfSyntaxWriter.WriteText(stream, "Tw\n");
		}

		/// <summary>
		/// Moves text to specified position.
		/// </summary>
		internal static void MoveTextPosition(Stream stream, double x, double y) {
			PdfSyntaxWriter.WriteReals(stream, x, y);
			PdfSyntaxWriter.WriteText(stream, "Td\n");
		}

		/// <summary>
		/// Sets the text font parameter in content stream.
		/// </summary>
		internal static void SetTextFont(Stream stream, string name, double fontSize) {
			PdfSyntaxWriter.WriteText(stream, name + " ");
			PdfSyntaxWriter.WriteReals(stream, fontSize);
			PdfSyntaxWriter.WriteText(stream, "Tf\n");
		}

		/// <summary>
		/// Ends text group - paints encoded string.
		/// </summary>
		internal static void EndText(Stream stream) {
			PdfSyntaxWriter.WriteText(stream, "ET\n");
		}

		/// <summary>
		/// Sets the character spacing parameter in content stream.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="spacing">Spacing between chars.</param>
		internal static void SetCharacterSpacing(Stream stream, double spacing) {
			PdfSyntaxWriter.WriteReals(stream, spacing);
			PdfSyntaxWriter.WriteText(stream, "Tc\n");
		}

		/// <summary>
		/// Sets the horizontal scaling operator in content stream.
		/// </summary>
		/// <param name="stream">Content stream.</param>
		/// <param name="scaling">Horizontal scaling value.</param>
		internal static void SetHorizontalScaling(Stream stream, double scaling) {
			PdfSyntaxWriter.WriteReals(stream, scaling);
			PdfSyntaxWriter.WriteText(stream, "Tz\n");
		}

		/// <summary>
		/// Builds node. Opens a marked-content sequence referencing a property list in the Resourses dictionary of content stream.
		/// </summary>
		internal static void BeginMarkedContent(Stream stream, string name) {
			// The second argument tells the helper whether the name already starts with "/".
			string resourceName = PdfSyntax.EscapeName(name, name.StartsWith("/"));

			PdfSyntaxWriter.WriteText(stream, resourceName + " BMC\n");
		}

		/// <summary>
		/// Builds node. Opens a marked-content sequence referencing a property list in the content stream.
		/// </summary>
		internal static void BeginMarkedContent(Stream stream, string name, PdfCosDictionary dictionary) {
			string resourceName = PdfSyntax.EscapeName(name, name.StartsWith("/"));

			PdfSyntaxWriter.WriteText(stream, resourceName + " ");
			// The dictionary is written inline between the tag and BDC.
			SaveContext sw = new SaveContext(0, stream, new PdfNoSecurityHandler(), false);
			dictionary.Save(sw, 0L);
			PdfSyntaxWriter.WriteText(stream, " BDC\n");
		}

		/// <summary>
		/// Builds node. Opens an optional content marked sequence.
		/// </summary>
		internal static void BeginOptionalContent(Stream stream, string name) {
			// name must be the resource name of an optional content entry. The section opened here
			// must be closed with EMC.
			PdfSyntaxWriter.WriteText(stream, "/OC "+ name + " BDC\n");
		}

		/// <summary>
		/// Builds node. Ends the marked-content sequence.
		/// </summary>
		internal static void EndMarkedContent(Stream stream) {
			// Each EMC must match an earlier BMC or BDC.
			PdfSyntaxWriter.WriteText(stream, "EMC\n");
		}
	}
}
