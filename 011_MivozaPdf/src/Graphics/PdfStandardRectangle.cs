using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using System.Globalization;


namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a four-number array that specifies the lower-left x, lower-left y, upper-right x, and upper-right y coordinates of a rectangle.
    /// </summary>
    public class PdfStandardRectangle
    {
        /// <summary>
        /// The coordinates are held directly as the PDF number array, so edits here change the
        /// document object itself.
        /// </summary>
        PdfCosArray array;

        /// <summary>
        /// Initializes a new instance of the PdfStandardRectangle class.
        /// </summary>
        public PdfStandardRectangle()
        {
            this.array = new PdfCosArray(new double[] { 0, 0, 0, 0 });
        }

        /// <summary>
        /// Initializes a new instance of the PdfStandardRectangle class with the specified values.
        /// </summary>
        /// <param name="llx">Lower-left x coordinate of a rectangle.</param>
        /// <param name="lly">Lower-left y coordinate of a rectangle.</param>
        /// <param name="urx">Upper-right x coordinate of a rectangle.</param>
        /// <param name="ury">Upper-right y coordinate of a rectangle.</param>
        public PdfStandardRectangle(double llx, double lly, double urx, double ury)
            : this(new double[] { llx, lly, urx, ury })
        {
        }

        /// <summary>
        /// Initializes a new instance of the PdfStandardRectangle class with the specified points.
        /// </summary>
        /// <param name="ll">Lower-left point of a rectangle.</param>
        /// <param name="ur">Upper-right point of a rectangle.</param>
        public PdfStandardRectangle(PdfPoint ll, PdfPoint ur)
            : this()
        {
            // Points are stored as given and are not reordered, unlike the array constructors.
            LL = ll;
            UR = ur;
        }

        internal PdfStandardRectangle(PdfCosArray array)
        {
            // Corners are swapped in the given array itself so that LL is always the minimum and
            // UR the maximum. Example: [10 20 0 5] becomes [0 5 10 20].
            double[] value = array.ReadArrayData();
            if (value[0] > value[2])
            {
                PdfCosObject temp = array[0];
                array[0] = array[2];
                array[2] = temp;
            }
            if (value[1] > value[3])
            {
                PdfCosObject temp = array[1];
                array[1] = array[3];
                array[3] = temp;
            }
            this.array = array;
        }

        internal PdfStandardRectangle(double[] value)
        {
            // Changes the caller's array in place before wrapping it.
            if (value[0] > value[2])
            {
                double temp = value[0];
                value[0] = value[2];
                value[2] = temp;
            }
            if (value[1] > value[3])
            {
                double temp = value[1];
                value[1] = value[3];
                value[3] = temp;
            }
            this.array = new PdfCosArray(value);
        }

        internal PdfCosArray CosArray
        {
            get
            {
                return array;
            }
            set
            {
                array = value;
            }
        }

        /// <summary>
        /// Gets the lower-left x coordinate of a rectangle.
        /// </summary>
        public double LLX
        {
            get
            {
                return array.GetElementAsNumber(0);
            }
            internal set
            {
                // The setters do not reorder coordinates; a value past the opposite edge gives a
                // negative Width or Height.
                array[0] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets the lower-left y coordinate of a rectangle.
        /// </summary>
        public double LLY
        {
            get
            {
                return array.GetElementAsNumber(1);
            }
            internal set
            {
                array[1] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets or sets the lower-left point of a rectangle.
        /// </summary>
        public PdfPoint LL
        {
            get
            {
                return new PdfPoint(array.GetElementAsNumber(0), array.GetElementAsNumber(1));
            }
            set
            {
                if (value == null)
	            {
                    throw new ArgumentNullException("LL");
	            }
                array[0] = new PdfCosNumber(value.X);
                array[1] = new PdfCosNumber(value.Y);
            }
        }

        /// <summary>
        /// Gets the upper-right x coordinate of a rectangle.
        /// </summary>
        public double URX
        {
            get
            {
                return array.GetElementAsNumber(2);
            }
            internal set
            {
                array[2] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets the upper-right y coordinate of a rectangle.
        /// </summary>
        public double URY
        {
            get
            {
                return array.GetElementAsNumber(3);
            }
            internal set
            {
                array[3] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets or sets the upper-right point of a rectangle.
        /// </summary>
        public PdfPoint UR
        {
            get
            {
                return new PdfPoint(array.GetElementAsNumber(2), array.GetElementAsNumber(3));
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("UR");
                }
                array[2] = new PdfCosNumber(value.X);
                array[3] = new PdfCosNumber(value.Y);
            }
        }

        /// <summary>
        /// Gets the width of the rectangle.
        /// </summary>
        public double Width
        {
            get { return URX - LLX; }
            internal set
            {
                // Width keeps LLX fixed and moves URX.
                if (value < 0)
	            {
                    throw new ArgumentOutOfRangeException("Width cannot be less than zero.");
	            }
                URX = LLX + value;
            }
        }

        /// <summary>
        /// Gets the height of the rectangle.
        /// </summary>
        public double Height
        {
            get { return URY - LLY; }
            internal set
            {
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("Height cannot be less than zero.");
                }
                // Height keeps LLY fixed and moves URY.
                URY = LLY + value;
            }
        }

        /// <summary>
        /// Returns a string representation of this standard rectangle.
        /// </summary>
        /// <returns>A string that contains the lower-left and upper-right coordinates of the rectangle.</returns>
        public override string ToString()
        {
            return String.Format(CultureInfo.InvariantCulture, "[LLX:{0:0.######} LLY:{1:0.######} URX:{2:0.######} URY:{3:0.######} W:{4:0.######} H:{5:0.######} ]",
                LLX, LLY, URX, URY, Width, Height);
        }

        /// <summary>
        /// Determines whether the given point is contained within the area of this rectangle.
        /// </summary>
        /// <param name="point">Point to test.</param>
        /// <returns>True if the point is contained, otherwise, False.</returns>
        public bool IsPointInRectangle(PdfPoint point)
        {
            if (point == null)
            {
                throw new ArgumentNullException("point");
            }
            return IsPointInRectangle(point.X, point.Y);
        }

        /// <summary>
        /// Determines whether the given point is contained within the area of this rectangle.
        /// </summary>
        /// <param name="x">Horizontal position of point to test.</param>
        /// <param name="y">Vertical position of point to test.</param>
        /// <returns>True if the point is contained, otherwise, False.</returns>
        public bool IsPointInRectangle(double x, double y)
        {
            // The test includes the edges and assumes normalized corners; with LLX > URX no point
            // matches.
            return (x >= LLX && x <= URX && y >= LLY && y <= URY);
        }

        internal double[] ToStandardArray()
        {
            return array.ReadArrayData();
        }

        internal bool IsEmpty
        {
            get
            {
                // A rectangle with all four coordinates at zero counts as empty, the same as a
                // missing array.
                return array == null ||
                    (LLX == 0 && LLY == 0 && URX == 0 && URY == 0);
            }
        }

        internal PdfPoint[] Transform(PdfPoint[] points)
        {
            PdfPoint[] rLine;
            PdfPoint[] line = new PdfPoint[2];
            line[0] = new PdfPoint(LLX, LLY);
            line[1] = new PdfPoint(URX, URY);
            rLine = line;
            // The rectangle is passed as its two corners, lower-left then upper-right.
            return ContentStreamBuilder.ClipPolygon(rLine, points);
        }
    }
}
