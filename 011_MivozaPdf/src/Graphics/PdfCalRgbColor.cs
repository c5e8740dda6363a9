using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a device independent calibrated RGB (red green blue) color.
    /// </summary>
    public class PdfCalRgbColor : PdfColor
    {
        #region Internal Fields

        private double red;
        private double green;
        private double blue;

        #endregion Internal Fields

        #region Construction

        /// <summary>
        /// Initializes new instance of <see cref="PdfCalRgbColor"/> class using specified <see cref="PdfCalRgbColorSpace"/> color space.
        /// </summary>
        /// <param name="colorSpace"></param>
        public PdfCalRgbColor(PdfCalRgbColorSpace colorSpace) : base(colorSpace)
        {

        }

        #endregion Construction

        #region Methods

        #region Public Methods

        /// <summary>
        /// Returns true if this instance is equal to a specified object, otherwise returns false.
        /// </summary>
        /// <param name="obj">The object.</param>
        /// <returns></returns>
        public override bool Equals(object obj)
        {
            // Any non-CalRgb object, including null, compares unequal.
            PdfCalRgbColor other = obj as PdfCalRgbColor;
            if (other == null)
            {
                return false;
            }

            // Colors from different color spaces are unequal even when their components match.
            if (!ColorSpace.Equals(other.ColorSpace))
            {
                return false;
            }

            return (other.Red == Red && other.Green == Green && other.Blue == Blue);
        }

        /// <summary>
        /// Returns <see cref="PdfCalRgbColor"/> instance hash code.
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode()
        {
            // Weights the channels so that permutations such as (1,0,0) and (0,0,1) hash apart:
            // 100 against 1. Equal colors produce equal sums, so this agrees with Equals.
            return ((red * 100) + (green * 10) + blue).GetHashCode();
        }

        #endregion Public Methods

        #region Internal Methods

        /// <summary>
        /// Writes three components at the offset and returns how many were written, so the caller
        /// can advance its position.
        /// </summary>
        internal override int GetComponents(double[] dest, int destOffset)
        {
            dest[destOffset] = Red;
            dest[destOffset + 1] = Green;
            dest[destOffset + 2] = Blue;

            return 3;
        }

        #endregion Internal Methods

        /// <summary>
        /// Returns a copy of the <see cref="PdfCalRgbColor"/> instance.
        /// </summary>
        /// <returns></returns>
        public override PdfColor Copy()
        {
            // The copy shares the color space instance; only the component values are duplicated.
            PdfCalRgbColor color = new PdfCalRgbColor(ColorSpace as PdfCalRgbColorSpace);
            color.Red = Red;
            color.Green = Green;
            color.Blue = Blue;

            return color;
        }

        #endregion Methods

        #region Properties

        #region Public Properties

        /// <summary>
        /// Gets or sets red color component value.
        /// </summary>
        public double Red
        {
            get
            {
                return red;
            }
            set
            {
                // All three setters reject values outside 0..1, so CreateColor throws on
                // out-of-range input instead of clamping.
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("Red", "Red cannot be less than 0 or greater than 1");
                }

                red = value;
            }
        }

        /// <summary>
        /// Gets or sets green color component value.
        /// </summary>
        public double Green
        {
            get
            {
                return green;
            }
            set
            {
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("Green", "Green cannot be less than 0 or greater than 1");
                }

                green = value;
            }
        }

        /// <summary>
        /// Gets or sets blue color component value.
        /// </summary>
        public double Blue
        {
            get
            {
                return blue;
            }
            set
            {
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("Blue", "Blue cannot be less than 0 or greater than 1");
                }

                blue = value;
            }
        }

        #endregion Public Properties

        #endregion Properties
    }
}
