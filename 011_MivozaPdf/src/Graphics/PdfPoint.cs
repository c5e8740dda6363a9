using System;
using System.Globalization;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Defines an ordered pair of doubles, usually the x- and y-coordinates of a point, that specifies location in two-dimensional coordinate system.
    /// </summary>
    public class PdfPoint
    {
        /// <summary>
        /// The fields are internal so the matrix code can update points in place without going
        /// through the properties.
        /// </summary>
        internal double x;

        internal double y;

        /// <summary>
        /// Initializes a new instance of the PdfPoint class.
        /// </summary>
        public PdfPoint()
        {
            x = 0;
            y = 0;
        }

        /// <summary>
        /// Initializes a new instance of the PdfPoint class with the specified coordinates.
        /// </summary>
        /// <param name="x">The horizontal position of the point.</param>
        /// <param name="y">The vertical position of the point.</param>
        public PdfPoint(double x, double y)
        {
            this.x = x;
            this.y = y;
        }

        /// <summary>
        /// Initializes a new instance of the PdfPoint class with the specified coordinates.
        /// </summary>
        /// <param name="point">The point that contains coordinates.</param>
        public PdfPoint(PdfPoint point)
        {
            // Copies the coordinates, so the new point does not share state with the source.
            if (point == null)
            {
                throw new ArgumentNullException("point");
            }
            this.x = point.x;
            this.y = point.y;
        }

        /// <summary>
        /// Gets or sets the horizontal position of the point.
        /// </summary>
        public double X
        {
            get
            {
                return x;
            }
            set
            {
                x = value;
            }
        }

        /// <summary>
        /// Gets or sets the vertical position of the point.
        /// </summary>
        public double Y
        {
            get
            {
                return y;
            }
            set
            {
                y = value;
            }
        }

        /// <summary>
        /// Returns a string representation of the point.
        /// </summary>
        /// <returns>A string that contains X and Y coordinates.</returns>
        public override string ToString()
        {
            // Uses the invariant culture so the decimal separator is always '.'; up to eight
            // fractional digits, without trailing zeros.
            return String.Format(CultureInfo.InvariantCulture, "X: {0:0.########}; Y: {1:0.########}", x, y);
        }
    }
}
