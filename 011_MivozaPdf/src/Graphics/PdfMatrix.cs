using System;
using System.Linq;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a transformation matrix, which defines the affine transformation from two-dimensional coordinates to two-dimensional coordinates.
    /// </summary>
    public class PdfMatrix
    {
        /// <summary>
        /// Elements follow the PDF [a b c d e f] order: a point maps as x' = m11*x + m21*y + tx and
        /// y' = m12*x + m22*y + ty.
        /// </summary>
        private double m11, m12, m21, m22, tx, ty;

        /// <summary>
        /// Initializes a new instance of the PdfMatrix class.
        /// </summary>
        public PdfMatrix()
        {
            m11 = 1;
            m12 = 0;
            m21 = 0;
            m22 = 1;
            tx = 0;
            ty = 0;
        }

        /// <summary>
        /// Initializes a new instance of the PdfMatrix class with the specified values.
        /// </summary>
        /// <param name="m11">Value of M11.</param>
        /// <param name="m12">Value of M12.</param>
        /// <param name="m21">Value of M21.</param>
        /// <param name="m22">Value of M22.</param>
        /// <param name="tx">Value of TX.</param>
        /// <param name="ty">Value of TY.</param>
        public PdfMatrix(double m11, double m12, double m21, double m22, double tx, double ty)
        {
            this.m11 = m11;
            this.m12 = m12;
            this.m21 = m21;
            this.m22 = m22;
            this.tx = tx;
            this.ty = ty;
        }

        /// <summary>
        /// Reads the first six entries in [m11 m12 m21 m22 tx ty] order; a shorter array throws
        /// IndexOutOfRangeException and extra entries are ignored.
        /// </summary>
        internal PdfMatrix(double[] matrix)
        {
            this.m11 = matrix[0];
            this.m12 = matrix[1];
            this.m21 = matrix[2];
            this.m22 = matrix[3];
            this.tx = matrix[4];
            this.ty = matrix[5];
        }

        /// <summary>
        /// Initializes a new instance of the PdfMatrix class with values from existing matrix.
        /// </summary>
        /// <param name="matrix">Matrix to copy from.</param>
        public PdfMatrix(PdfMatrix matrix)
            : this()
        {
            // A null source leaves the identity matrix set by the default constructor instead of
            // throwing.
            if (matrix != null)
            {
                this.m11 = matrix.M11;
                this.m12 = matrix.M12;
                this.m21 = matrix.M21;
                this.m22 = matrix.M22;
                this.tx = matrix.TX;
                this.ty = matrix.TY;
            }
        }

        /// <summary>
        /// Gets or sets horizontally scalling element of the matrix.
        /// </summary>
        public double M11
        {
            get
            {
                return m11;
            }
            set
            {
                m11 = value;
            }
        }

        /// <summary>
        /// Gets or sets horizontal skew of the matrix.
        /// </summary>
        public double M12
        {
            get
            {
                return m12;
            }
            set
            {
                m12 = value;
            }
        }

        /// <summary>
        /// Gets or sets vertical skew of the matrix.
        /// </summary>
        public double M21
        {
            get
            {
                return m21;
            }
            set
            {
                m21 = value;
            }
        }

        /// <summary>
        /// Gets or sets vertically scalling element of the matrix.
        /// </summary>
        public double M22
        {
            get
            {
                return m22;
            }
            set
            {
                m22 = value;
            }
        }

        /// <summary>
        /// Gets or sets horizontal translation of the matrix.
        /// </summary>
        public double TX
        {
            get
            {
                return tx;
            }
            set
            {
                tx = value;
            }
        }

        /// <summary>
        /// Gets or sets vertical translation of the matrix.
        /// </summary>
        public double TY
        {
            get
            {
                return ty;
            }
            set
            {
                ty = value;
            }
        }

        /// <summary>
        /// Gets the horizontal scale factor represented by the matrix.
        /// </summary>
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public double XScale
        {
            get
            {
                // Exact zero tests pick the cheap axis-aligned paths; any other matrix falls
                // through to the length of the transformed unit x vector. Example: a 90 degree
                // rotation scaled by 2 gives (0, 2, -2, 0), so XScale is 2.
                if (m12 == 0)
                { //no rotation or shear
                    if (m11 > 0) return m11;
                    return -m11;
                }
                else if (m11 == 0)
                { //90 or 270 degrees of rotation
                    if (m12 > 0) return m12;
                    return -m12;
                }
                else return Math.Sqrt(m11 * m11 + m12 * m12); //any other matrix
            }
        }

        /// <summary>
        /// Gets the vertical scale factor represented by the matrix.
        /// </summary>
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public double YScale
        {
            get
            {
                // Mirrors XScale using the image of the unit y vector (m21, m22).
                if (m21 == 0) //no rotation or shear
                {
                    if (m22 > 0) return m22;
                    return -m22;
                }
                else if (m22 == 0) //90 or 270 degrees of rotation
                {
                    if (m21 > 0) return m21;
                    return -m21;
                }
                else return Math.Sqrt(m21 * m21 + m22 * m22); //any other matrix
            }
        }

        internal double Determinant
        {
            get
            {
                // Square root of the absolute determinant, i.e. the uniform scale that keeps the
                // area factor. Example: scale (2, 8) gives sqrt(16) = 4.
                return Math.Sqrt(Math.Abs(m11 * m22 - m12 * m21));
            }
        }

        internal bool Is90Or270or0180Rotation
        {
            get
            {
                // Uses double machine epsilon as the zero tolerance: either both skew terms or
                // both scale terms must be effectively zero, which covers 0, 90, 180 and 270
                // degrees.
                return (Math.Abs(m12) < 2.220446049250313e-16 && Math.Abs(m21) < 2.220446049250313e-16) || (Math.Abs(m11) < 2.220446049250313e-16 && Math.Abs(m22) < 2.220446049250313e-16);
            }
        }

        /// <summary>
        /// Inverts the matrix.
        /// </summary>
        public void Invert()
        {
            // A singular matrix (zero determinant) makes den infinite and fills the result with
            // infinities or NaN; no exception is raised.
            double den = 1 / (m11 * m22 - m12 * m21);
            double n11 = m22 * den;
            double n12 = -m12 * den;
            double n21 = -m21 * den;
            double n22 = m11 * den;
            // The new translation is the old one pushed through the inverted linear part and
            // negated, so that applying this matrix and then the inverse returns the original
            // point.
            double ntx = -tx * n11 - ty * n21;
            double nty = -tx * n12 - ty * n22;
            m11 = n11;
            m12 = n12;
            m21 = n21;
            m22 = n22;
            this.tx = ntx;
            this.ty = nty;
        }

        /// <summary>
        /// Multiplies the matrix by given matrix.
        /// </summary>
        /// <param name="matrix">Matrix to multiply by.</param>
        public void Multiply(PdfMatrix matrix)
        {
            Multiply(matrix, false);
        }

        /// <summary>
        /// Multiplies the matrix by given matrix.
        /// </summary>
        /// <param name="matrix">Matrix to multiply by.</param>
        /// <param name="append">Determines whether the multiplication should applies before or after transformation.</param>
        public void Multiply(PdfMatrix matrix, bool append)
        {
            double na11, na12, na21, na22, ntx, nty;
            // Prepend mode: the given matrix acts on coordinates first and this matrix afterwards,
            // so Translate, Rotate and Scale work in the current local space.
            if (!append)
            {
                na11 = m11 * matrix.m11 + m21 * matrix.m12;
                na12 = m12 * matrix.m11 + m22 * matrix.m12;
                ntx = m11 * matrix.tx + m21 * matrix.ty + tx;

                na21 = m11 * matrix.m21 + m21 * matrix.m22;
                na22 = m12 * matrix.m21 + m22 * matrix.m22;
                nty = m12 * matrix.tx + m22 * matrix.ty + ty;
            }
            else
            {
                // Append mode: this matrix acts first and the given matrix afterwards, so the
                // translation is also carried through the given matrix.
                na11 = m11 * matrix.m11 + m12 * matrix.m21;
                na12 = m11 * matrix.m12 + m12 * matrix.m22;

                na21 = m21 * matrix.m11 + m22 * matrix.m21;
                na22 = m21 * matrix.m12 + m22 * matrix.m22;

                ntx = tx * matrix.m11 + ty * matrix.m21 + matrix.tx;
                nty = tx * matrix.m12 + ty * matrix.m22 + matrix.ty;
            }

            // Results go to temporaries first because every new element reads several old ones;
            // writing fields in place would mix old and new values.
            m11 = na11;
            m12 = na12;
            m21 = na21;
            m22 = na22;
            this.tx = ntx;
            this.ty = nty;
        }

        /// <summary>
        /// Multiplies the matrix by translation matrix.
        /// </summary>
        /// <param name="tx">Horizontal translation.</param>
        /// <param name="ty">Vertical translation.</param>
        public void Translate(double tx, double ty)
        {
            var matrix = new PdfMatrix(1, 0, 0, 1, tx, ty);
            this.Multiply(matrix, false);
        }

        /// <summary>
        /// Multiplies the matrix by rotation matrix.
        /// </summary>
        /// <param name="angle">Angle of rotation (in degrees).</param>
        public void Rotate(double angle)
        {
            // The angle is in degrees and positive values rotate counter-clockwise in the usual
            // y-up PDF space.
            double cos = Math.Cos(Math.PI * angle / 180);
            double sin = Math.Sin(Math.PI * angle / 180);
            var matrix = new PdfMatrix(cos, sin, -sin, cos, 0, 0);
            this.Multiply(matrix, false);
        }

        /// <summary>
        /// Multiplies the matrix by scaling matrix.
        /// </summary>
        /// <param name="sx">Horizontal scalling.</param>
        /// <param name="sy">Vertical scalling.</param>
        public void Scale(double sx, double sy)
        {
            var matrix = new PdfMatrix(sx, 0, 0, sy, 0, 0);
            this.Multiply(matrix);
        }

        /// <summary>
        /// Transforms points using the matrix.
        /// </summary>
        /// <param name="points">Points to transform.</param>
        public void TransformPoints(PdfPoint[] points)
        {
            foreach (var p in points)
            {
                TransformPointInPlace(p);
            }
        }

        /// <summary>
        /// Transforms points using the matrix.
        /// </summary>
        /// <param name="points">Points to transform.</param>
        public void TransformPoints(double[] points)
        {
            double x, y;
            // Reads the array as interleaved x,y pairs; with an odd length the last value is left
            // untouched.
            for (int i = 0; i < points.Length - 1; i += 2)
            {
                x = m11 * points[i] + m21 * points[i + 1] + tx;
                y = m12 * points[i] + m22 * points[i + 1] + ty;
                points[i] = x;
                points[i + 1] = y;
            }
        }

        /// <summary>
        /// Transforms vectors using the matrix.
        /// </summary>
        /// <param name="points">Vectors to transform.</param>
        public void TransformVectors(PdfPoint[] points)
        {
            // Vectors ignore tx and ty, so only direction and length change.
            for (int i = 0; i < points.Length; i++)
            {
                points[i] = TransformVector(points[i]);
            }
        }

        /// <summary>
        /// Transforms the point using the matrix.
        /// </summary>
        /// <param name="x">Horizontal position of point to transform.</param>
        /// <param name="y">Vertical position of point to transform.</param>
        /// <returns>Transformed point.</returns>
        public PdfPoint TransformPoint(double x, double y)
        {
            var p = new PdfPoint(x, y);
            TransformPointInPlace(p);
            return p;
        }

        /// <summary>
        /// Transforms the point using the matrix.
        /// </summary>
        /// <param name="x">Horizontal position of point to transform.</param>
        /// <param name="y">Vertical position of point to transform.</param>
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public void TransformPoint(ref float x, ref float y)
        {
            // The calculation runs in double and is cast back to float only at the end.
            double nx = m11 * x + m21 * y + tx;
            double ny = m12 * x + m22 * y + ty;
            x = (float)nx;
            y = (float)ny;
        }

        /// <summary>
        /// Changes the given instance, so every holder of that reference sees the new coordinates.
        /// </summary>
        internal void TransformPointInPlace(PdfPoint point)
        {
            double x = m11 * point.x + m21 * point.y + tx;
            double y = m12 * point.x + m22 * point.y + ty;
            point.x = x;
            point.y = y;
        }

        /// <summary>
        /// Transforms the point using the matrix.
        /// </summary>
        /// <param name="point">Point to transform.</param>
        public PdfPoint TransformPoint(PdfPoint point)
        {
            return TransformPoint(point.x, point.y);
        }

        /// <summary>
        /// Transforms the vector using the matrix.
        /// </summary>
        /// <param name="x">X of vector to transform.</param>
        /// <param name="y">Y of vector to transform.</param>
        /// <returns>Transformed vector.</returns>
        public PdfPoint TransformVector(double x, double y)
        {
            PdfPoint result = new PdfPoint();
            result.X = m11 * x + m21 * y;
            result.Y = m12 * x + m22 * y;
            return result;
        }

        /// <summary>
        /// Transforms the vector using the matrix.
        /// </summary>
        /// <param name="point">Vector to transform.</param>
        public PdfPoint TransformVector(PdfPoint point)
        {
            return TransformVector(point.X, point.Y);
        }

        /// <summary>
        /// Inverts the transformation of given point.
        /// </summary>
        /// <param name="point">Transformed point.</param>
        /// <returns>Transformation invert of given point.</returns>
        public PdfPoint InverseTransformPoint(PdfPoint point)
        {
            return InverseTransformPoint(point.X, point.Y);
        }

        /// <summary>
        /// Inverts the transformation of given point.
        /// </summary>
        /// <param name="x">Horizontal position of transformed point.</param>
        /// <param name="y">Vertical position of transformed point.</param>
        /// <returns>Transformation invert of given point.</returns>
        public PdfPoint InverseTransformPoint(double x, double y)
        {
            PdfPoint result = new PdfPoint();
            // Solves the 2x2 system directly instead of building an inverse matrix; a zero
            // determinant yields infinity or NaN.
            result.X = (this.m22 * (x - this.tx) - this.m21 * (y - this.ty)) / (this.m22 * this.m11 - this.m21 * this.m12);
            // Y is recovered by back-substitution from whichever equation has a non-zero divisor,
            // to avoid dividing by a zero m21.
            if (this.m21 != 0)
            {
                result.Y = (x - this.tx - this.m11 * result.X) / this.m21;
            }
            else
            {
                result.Y = (y - this.ty - this.m12 * result.X) / this.m22;
            }
            return result;
        }

        /// <summary>
        /// Inverts the transformation of given points.
        /// </summary>
        /// <param name="points">Transformed points.</param>
        public void InverseTransformPoints(PdfPoint[] points)
        {
            for (int i = 0; i < points.Length; i++)
            {
                points[i] = InverseTransformPoint(points[i]);
            }
        }

        /// <summary>
        /// Creates translation matrix.
        /// </summary>
        /// <param name="tx">Horizontal movement.</param>
        /// <param name="ty">Vertical movement.</param>
        /// <returns>Translation matrix.</returns>
        public static PdfMatrix TranslatedMatrix(double tx, double ty)
        {
            return new PdfMatrix(1, 0, 0, 1, tx, ty);
        }

        /// <summary>
        /// Creates rotation matrix.
        /// </summary>
        /// <param name="angle">Angle of rotation in degrees.</param>
        /// <returns>Rotation matrix.</returns>
        public static PdfMatrix RotatedMatrix(double angle)
        {
            double cos = Math.Cos(Math.PI * angle / 180);
            double sin = Math.Sin(Math.PI * angle / 180);
            return new PdfMatrix(cos, sin, -sin, cos, 0, 0);
        }

        /// <summary>
        /// Creates scalling matrix.
        /// </summary>
        /// <param name="sx">Horizontal scale factor.</param>
        /// <param name="sy">Vertical scale factor.</param>
        /// <returns>Scalling matrix.</returns>
        public static PdfMatrix ScaledMatrix(double sx, double sy)
        {
            return new PdfMatrix(sx, 0, 0, sy, 0, 0);
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public double[] TransformRectangle(double x1, double y1, double x2, double y2)
        {
            // When x1 > x2 the input comes back unchanged; only y may be reversed.
            double[] rectangle = new double[] { x1, y1, x2, y2 };
            if (x1 > x2)
                return rectangle;
            // All four corners are transformed because rotation or skew can move any of them to
            // the extreme, so the result is the bounding box of the transformed rectangle.
            PdfPoint lb = TransformPoint(x1, y1);
            PdfPoint lt = TransformPoint(x1, y2);
            PdfPoint rt = TransformPoint(x2, y2);
            PdfPoint rb = TransformPoint(x2, y1);

            rectangle[0] = Math.Min(Math.Min(lb.X, lt.X), Math.Min(rt.X, rb.X));
            rectangle[1] = Math.Min(Math.Min(lb.Y, lt.Y), Math.Min(rt.Y, rb.Y));
            rectangle[2] = Math.Max(Math.Max(lb.X, lt.X), Math.Max(rt.X, rb.X));
            rectangle[3] = Math.Max(Math.Max(lb.Y, lt.Y), Math.Max(rt.Y, rb.Y));

            return rectangle;
        }

        internal double GetRotationAngle()
        {
            // Angle in radians of the transformed x axis, in the range -pi..pi.
            double a = Math.Atan2(m12, m11);
            return a;
        }

        internal PdfPoint GetScaling()
        {
            // Compares how this matrix maps (1,1) against a pure rotation by the same angle; the
            // ratio per axis removes the rotation and leaves the scale.
            var testLine = new[] { new PdfPoint(1, 1) };
            var originalLine = new[] { new PdfPoint(1, 1) };
            var sourceAngle = GetRotationAngle();
            var angle = sourceAngle * 180.0 / Math.PI;
            var matrix = new PdfMatrix();
            matrix.Rotate((float)angle);
            matrix.TransformVectors(testLine);
            TransformVectors(originalLine);
            var result = new PdfPoint(1, 1);
            // A zero component in the rotated probe has no usable ratio, so 1 is used in its
            // place.
            result.X = testLine[0].X != 0 ? Math.Abs(originalLine[0].X / testLine[0].X) : 1;
            result.Y = testLine[0].Y != 0 ? Math.Abs(originalLine[0].Y / testLine[0].Y) : 1;
            // A zero scale on one axis copies the other axis so callers never get a zero divisor.
            if (result.Y == 0)
                result.Y = result.X;
            if (result.X == 0)
                result.X = result.Y;
            return result;
        }

        internal PdfPoint GetScaling3()
        {
            PdfPoint[] line;
            line = new PdfPoint[1];
            line[0] = new PdfPoint(1, 0);
            TransformVectors(line);
            double width = Math.Sqrt(line[0].X * line[0].X + line[0].Y * line[0].Y);
            // Values within 1e-7 of 1 are snapped to exactly 1 so rounding noise does not show as
            // a tiny scale.
            if (Math.Abs(1 - width) < 1.0E-7)
                width = 1;
            // Height is measured from the transformed unit y vector (0, 1).
            line = new PdfPoint[1];
            line[0] = new PdfPoint(0, 1);
            TransformVectors(line);
            double height = Math.Sqrt(line[0].X * line[0].X + line[0].Y * line[0].Y);
            if (Math.Abs(1 - height) < 1.0E-7)
                height = 1;

            var result = new PdfPoint(width, height);
            return result;
        }
    }
}
