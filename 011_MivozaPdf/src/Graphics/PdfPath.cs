/*
 * Builds a vector path by appending move, line, curve and close operators to a block stream. Along
 * the way it tracks three pieces of shared state: the current point, the start of the current
 * subpath, and the reflected control point used by the smooth curve methods. Relative variants add
 * their offsets to the current point and then delegate to, or repeat, the absolute logic. Each
 * added segment or shape also widens a running bounding box, using curve control points as well as
 * end points, and only the two opposite corners for rectangles and ellipses.
 */
using System;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    public class PdfPath
    {
        private double minXValue;
        private double minYValue;
        private double maxXValue;
        private double maxYValue;
        private PdfBlockStream operators;

        /// <summary>
        /// Set by each curve method and cleared by moves, lines, polylines and polygons.
        /// Rectangles, ellipses and CloseSubpath leave it unchanged.
        /// </summary>
        private PdfPoint reflectedControlPoint;
        private PdfPoint currentPoint;
        private PdfPoint subpathStart;

        public PdfPath()
        {
            this.operators = new PdfBlockStream();

            this.subpathStart = new PdfPoint();
            this.currentPoint = new PdfPoint();
            this.reflectedControlPoint = null;

            // Starting at the opposite extremes makes the first point passed to UpdateBounds set
            // all four limits at once.
            this.minXValue = this.minYValue = double.MaxValue;
            this.maxXValue = this.maxYValue = double.MinValue;
        }

        internal PdfBlockStream Operators
        {
            get
            {
                return this.operators;
            }
        }

        internal PdfPoint CurrentPoint
        {
            get
            {
                return this.currentPoint;
            }
        }

        internal PdfVisualRectangle Bounds
        {
            get
            {
                // Converts the extremes to an origin plus a size; points (1,2) and (4,6) give x 1,
                // y 2, width 3 and height 4.
                return new PdfVisualRectangle(this.minXValue, this.minYValue, this.maxXValue - this.minXValue, this.maxYValue - this.minYValue);
            }
        }

        private void UpdateBounds(double x, double y)
        {
            if (x < this.minXValue)
            {
                this.minXValue = x;
            }

            if (y < this.minYValue)
            {
                this.minYValue = y;
            }

            if (x > this.maxXValue)
            {
                this.maxXValue = x;
            }

            if (y > this.maxYValue)
            {
                this.maxYValue = y;
            }

        }

        /// <summary>
        /// Records the point as both the current point and the subpath start, so a later
        /// CloseSubpath can return to it.
        /// </summary>
        public void StartSubpath(double x, double y)
        {
            this.currentPoint.X = x;
            this.currentPoint.Y = y;

            this.subpathStart.X = x;
            this.subpathStart.Y = y;

            Pcl.ContentStreamBuilder.MoveTo(this.operators, x, y);
            this.reflectedControlPoint = null;

            this.UpdateBounds(x, y);
        }

        /// <summary>
        /// Offsets from the current point, not from the previous subpath start. From current
        /// (10,10), arguments (5,-2) start a subpath at (15,8).
        /// </summary>
        internal void StartSubpathRelative(double x, double y)
        {
            this.currentPoint.X += x;
            this.currentPoint.Y += y;

            this.subpathStart.X = this.currentPoint.X;
            this.subpathStart.Y = this.currentPoint.Y;

            Pcl.ContentStreamBuilder.MoveTo(this.operators, this.currentPoint.X, this.currentPoint.Y);
            this.reflectedControlPoint = null;

            this.UpdateBounds(this.currentPoint.X, this.currentPoint.Y);
        }

        public void AddLineTo(double x, double y)
        {
            this.currentPoint.X = x;
            this.currentPoint.Y = y;

            Pcl.ContentStreamBuilder.LineTo(this.operators, x, y);
            this.reflectedControlPoint = null;

            this.UpdateBounds(this.currentPoint.X, this.currentPoint.Y);
        }

        internal void AddLineToRelative(double x, double y)
        {
            this.currentPoint.X += x;
            this.currentPoint.Y += y;

            Pcl.ContentStreamBuilder.LineTo(this.operators, this.currentPoint.X, this.currentPoint.Y);
            this.reflectedControlPoint = null;

            this.UpdateBounds(this.currentPoint.X, this.currentPoint.Y);
        }

        /// <summary>
        /// Writes one line segment per point, starting from the current point. No move is emitted,
        /// so the first segment joins the existing path.
        /// </summary>
        public void AddPolyLineTo(PdfPoint[] points)
        {
            if (points == null)
            {
                throw new ArgumentNullException("points", "points cannot be null.");
            }

            for (int i = 0; i < points.Length; i++)
            {
                Pcl.ContentStreamBuilder.LineTo(this.operators, points[i].X, points[i].Y);

                this.UpdateBounds(points[i].X, points[i].Y);
            }

            this.currentPoint.X = points[points.Length - 1].X;
            this.currentPoint.Y = points[points.Length - 1].Y;

            this.reflectedControlPoint = null;
        }

        /// <summary>
        /// Emits a move to the first point, lines to the rest and a close. The current point is
        /// left at the last vertex rather than the first, and the subpath start is not updated.
        /// </summary>
        public void AddPolygon(PdfPoint[] points)
        {
            if (points == null || points.Length == 0)
            {
                throw new ArgumentNullException("points", "points cannot be null or empty.");
            }

            // The first polygon point is also passed to UpdateBounds.
            Pcl.ContentStreamBuilder.MoveTo(this.operators, points[0].X, points[0].Y);
            this.UpdateBounds(points[0].X, points[0].Y);

            for (int i = 1; i < points.Length; i++)
            {
                Pcl.ContentStreamBuilder.LineTo(this.operators, points[i].X, points[i].Y);

                this.UpdateBounds(points[i].X, points[i].Y);
            }

            Pcl.ContentStreamBuilder.ClosePath(this.operators);

            this.currentPoint.X = points[points.Length - 1].X;
            this.currentPoint.Y = points[points.Length - 1].Y;

            this.reflectedControlPoint = null;
        }

        /// <summary>
        /// Only the corners (left, top) and (left + width, top + height) reach the bounds. The
        /// current point, subpath start and reflected control point are left unchanged.
        /// </summary>
        public void AddRectangle(double left, double top, double width, double height)
        {
            Pcl.ContentStreamBuilder.AddRotatedRectangle(this.operators, left, top, width, height, 0.0);

            this.UpdateBounds(left, top);

            this.UpdateBounds(left + width, top + height);
        }

        public void AddRoundRectangle(double left, double top, double width, double height, double ellipseWidth, double ellipseHeight)
        {
            Pcl.ContentStreamBuilder.AddRoundedRectangle(this.operators, left, top, width, height, ellipseWidth, ellipseHeight, 0.0);

            this.UpdateBounds(left, top);

            this.UpdateBounds(left + width, top + height);
        }

        /// <summary>
        /// After the segment, the second control point mirrored about the end point is kept for
        /// AddSmoothBezierTo; with (x2, y2) = (8, 2) and end (10, 0), it is (12, -2).
        /// </summary>
        public void AddBezierTo(double x1, double y1, double x2, double y2, double x3, double y3)
        {
            Pcl.ContentStreamBuilder.CurveTo(this.operators, x1, y1, x2, y2, x3, y3);

            this.currentPoint.X = x3;
            this.currentPoint.Y = y3;

            this.reflectedControlPoint = new PdfPoint(x3 + (x3 - x2), y3 + (y3 - y2));

            // All three control and end points widen the bounds. Because a Bezier curve stays
            // inside the hull of its control points, the box can be larger than the curve itself.
            this.UpdateBounds(x1, y1);
            this.UpdateBounds(x2, y2);
            this.UpdateBounds(x3, y3);
        }

        internal void AddBezierToRelative(double x1, double y1, double x2, double y2, double x3, double y3)
        {
            this.AddBezierTo(this.currentPoint.X + x1, this.currentPoint.Y + y1,
                this.currentPoint.X + x2, this.currentPoint.Y + y2,
                this.currentPoint.X + x3, this.currentPoint.Y + y3);
        }

        /// <summary>
        /// Continues a cubic curve using the stored reflection as its first control point, or the
        /// current point when none is stored. The stored point may come from a quadratic curve as
        /// well, since both kinds share the field.
        /// </summary>
        internal void AddSmoothBezierTo(double x2, double y2, double x3, double y3)
        {
            if (this.reflectedControlPoint != null)
            {
                Pcl.ContentStreamBuilder.CurveTo(this.operators,
                    this.reflectedControlPoint.X, this.reflectedControlPoint.Y,
                    x2, y2, x3, y3);

                this.UpdateBounds(this.reflectedControlPoint.X, this.reflectedControlPoint.Y);
            }
            else
            {
                Pcl.ContentStreamBuilder.CurveTo(this.operators,
                    this.currentPoint.X, this.currentPoint.Y,
                    x2, y2, x3, y3);

                this.UpdateBounds(this.currentPoint.X, this.currentPoint.Y);
            }

            this.UpdateBounds(x2, y2);
            this.UpdateBounds(x3, y3);

            this.currentPoint.X = x3;
            this.currentPoint.Y = y3;

            this.reflectedControlPoint = new PdfPoint(x3 + (x3 - x2), y3 + (y3 - y2));

        }

        internal void AddSmoothBezierToRelative(double x2, double y2, double x3, double y3)
        {
            this.AddSmoothBezierTo(this.currentPoint.X + x2, this.currentPoint.Y + y2, this.currentPoint.X + x3, this.currentPoint.Y + y3);
        }

        /// <summary>
        /// Raises a quadratic curve to the cubic form the content stream needs: each cubic control
        /// point lies two thirds of the way from an end point to the quadratic control point. From
        /// current (0,0) with control (3,3) and end (6,0), the cubic controls are (2,2) and (4,2).
        /// </summary>
        internal void AddQuadraticBezierTo(double x1, double y1, double x2, double y2)
        {

            double xq1 = ((2.0 * x1) / 3.0) + (this.currentPoint.X / 3.0);
            double yq1 = ((2.0 * y1) / 3.0) + (this.currentPoint.Y / 3.0);

            double xq2 = ((2.0 * x1) / 3.0) + (x2 / 3.0);
            double yq2 = ((2.0 * y1) / 3.0) + (y2 / 3.0);

            Pcl.ContentStreamBuilder.CurveTo(this.operators, xq1, yq1, xq2, yq2, x2, y2);

            this.currentPoint.X = x2;
            this.currentPoint.Y = y2;

            this.UpdateBounds(xq1, yq1);
            this.UpdateBounds(xq2, yq2);
            this.UpdateBounds(x2, y2);

            // Reflects the quadratic control point for use by AddSmoothQuadraticBezierTo.
            this.reflectedControlPoint = new PdfPoint(x2 + (x2 - x1), y2 + (y2 - y1));
        }

        internal void AddQuadraticBezierToRelative(double x1, double y1, double x2, double y2)
        {
            this.AddQuadraticBezierTo(this.currentPoint.X + x1, this.currentPoint.Y + y1, this.currentPoint.X + x2, this.currentPoint.Y + y2);
        }

        internal void AddSmoothQuadraticBezierTo(double x2, double y2)
        {
            if (this.reflectedControlPoint != null)
            {
                // Reuses the stored reflection as the new quadratic control point.
                // AddQuadraticBezierTo then stores a fresh reflection, so a chain of smooth
                // segments keeps mirroring.
                this.AddQuadraticBezierTo(this.reflectedControlPoint.X, this.reflectedControlPoint.Y, x2, y2);
            }
            else
            {
                // Without a stored reflection, the control point equals the current point, which
                // makes the segment a straight line drawn as a curve.
                this.AddQuadraticBezierTo(this.currentPoint.X, this.currentPoint.Y, x2, y2);
            }
        }

        internal void AddSmoothQuadraticBezierToRelative(double x2, double y2)
        {
            this.AddSmoothQuadraticBezierTo(this.currentPoint.X + x2, this.currentPoint.Y + y2);
        }

        /// <summary>
        /// Consumes the points three at a time as the two control points and end point of
        /// successive cubic segments, starting at the current point.
        /// </summary>
        public void AddPolyBezierTo(PdfPoint[] points)
        {
            if (points == null)
            {
                throw new ArgumentNullException("points", "points cannot be null.");
            }

            if (points.Length < 3)
            {
                throw new ArgumentException("points array must have at least 3 elements.", "points");
            }

            for (int i = 0; i < points.Length; i += 3)
            {
                this.AddBezierTo(points[i].X, points[i].Y, points[i + 1].X, points[i + 1].Y, points[i + 2].X, points[i + 2].Y);
            }
        }

        public void AddEllipse(double left, double top, double width, double height)
        {
            Pcl.ContentStreamBuilder.AddEllipse(this.operators, left, top, width, height, 0.0);

            this.UpdateBounds(left, top);

            this.UpdateBounds(left + width, top + height);
        }

        /// <summary>
        /// Moves the current point back to the subpath start recorded by the last move, so relative
        /// commands after a close are measured from there.
        /// </summary>
        public void CloseSubpath()
        {
            this.currentPoint.X = this.subpathStart.X;
            this.currentPoint.Y = this.subpathStart.Y;

            Pcl.ContentStreamBuilder.ClosePath(this.operators);
        }
    }
}
