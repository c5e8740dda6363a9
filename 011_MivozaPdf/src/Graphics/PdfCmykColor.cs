using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represent a color based on the cyan, magenta, yellow, and black (CMYK) color model.
    /// </summary>
    public class PdfCmykColor : PdfColor
    {
        #region Internal Fields

        private double cyan;
        private double magenta;
        private double yellow;
        private double black;

        #endregion Internal Fields

        #region Construction

        /// <summary>
        /// Initializes new instance of <see cref="PdfCmykColor"/> class.
        /// </summary>
        public PdfCmykColor() : base(new PdfCmykColorSpace())
        {
            // A default color is pure black (C=M=Y=0, K=1).
            black = 1;
        }

        /// <summary>
        /// Initializes new instance of <see cref="PdfCmykColor"/> class using specified color component values.
        /// </summary>
        /// <param name="c">Cyan color value. Ranged from 0 to 1.</param>
        /// <param name="m">Magenta color value. Ranged from 0 to 1.</param>
        /// <param name="y">Yellow color value. Ranged from 0 to 1.</param>
        /// <param name="k">Black color value. Ranged 0 to 1.</param>
        public PdfCmykColor(double c, double m, double y, double k) : this()
        {
            // Writes the fields directly and skips the property range checks, so values outside
            // 0..1 are stored as given.
            cyan = c;
            magenta = m;
            yellow = y;
            black = k;
        }

        #endregion Construction

        #region Methods

        #region Public Methods

        /// <summary>
        /// Returns true if this instance is equal to a specified object, otherwise returns false.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals(object obj)
        {
            PdfCmykColor other = obj as PdfCmykColor;
            if (other == null)
            {
                return false;
            }

            // The color space is not compared; all CMYK colors share one device space type.
            return (other.C == cyan && other.M == magenta && other.Y == yellow && other.K == black);
        }

        /// <summary>
        /// Returns <see cref="PdfCmykColor"/> instance hash code.
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode()
        {
            // Places the channels at decimal weights 1000, 100, 10 and 1 so that swapped channels
            // usually hash apart; equal colors always hash equal.
            return ((cyan * 1000) + (magenta * 100) + (yellow * 10) + black).GetHashCode();
        }

        #endregion Public Methods

        #region Internal Methods

        /// <summary>
        /// Returns a copy of the <see cref="PdfCmykColor"/> instance.
        /// </summary>
        /// <returns></returns>
        public override PdfColor Copy()
        {
            // Goes through the unchecked constructor, so the copy keeps even out-of-range values.
            return new PdfCmykColor(cyan, magenta, yellow, black);
        }

        /// <summary>
        /// Writes four components in C, M, Y, K order and returns 4 so the caller can advance its
        /// position.
        /// </summary>
        internal override int GetComponents(double[] dest, int destOffset)
        {
            dest[destOffset] = C;
            dest[destOffset + 1] = M;
            dest[destOffset + 2] = Y;
            dest[destOffset + 3] = K;

            return 4;
        }

        #endregion Internal Methods

        #endregion Methods

        #region Properties

        #region Public Properties

        /// <summary>
        /// Gets or sets the cyan color value.
        /// </summary>
        public double C
        {
            get
            {
                return cyan;
            }
            set
            {
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("C", "Value must be between 0 and 1");
                }

                cyan = value;
            }
        }

        /// <summary>
        /// Gets or sets the magenta color value.
        /// </summary>
        public double M
        {
            get
            {
                return magenta;
            }
            set
            {
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("M", "Value must be between 0 and 1");
                }

                magenta = value;
            }
        }

        /// <summary>
        /// Gets or sets the yellow color value.
        /// </summary>
        public double Y
        {
            get
            {
                return yellow;
            }
            set
            {
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("Y", "Value must be between 0 and 1");
                }

                yellow = value;
            }
        }

        /// <summary>
        /// Gets or sets the black color value.
        /// </summary>
        public double K
        {
            get
            {
                return black;
            }
            set
            {
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("K", "Value must be between 0 and 1");
                }

                black = value;
            }
        }

        #endregion Public Properties

        #endregion Properties
    }
}
