/*
 * Holds a DeviceN color as an array of component values whose length must match the colorant count
 * of its color space. Equality compares the color space first and then each component. The hash
 * folds the components by powers of ten. Copy duplicates the array, so a copy and its original do
 * not share it.
 */
using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a multicolor color in a <see cref="PdfDeviceNColorSpace"/> color space.
    /// </summary>
    public class PdfDeviceNColor : PdfColor
    {
        #region Internal Fields

        private double[] components;

        #endregion Internal Fields

        #region Construction

        /// <summary>
        /// Initializes new instance of <see cref="PdfDeviceNColor"/> class using specified color space.
        /// </summary>
        /// <param name="colorSpace"></param>
        public PdfDeviceNColor(PdfDeviceNColorSpace colorSpace) : base(colorSpace)
        {
            if (colorSpace == null)
            {
                throw new ArgumentNullException("colorSpace", "colorSpace cannot be null");
            }

            // Starts with a single component; any later assignment to ColorComponents must match
            // the space's colorant count.
            components = new double[1];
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
            PdfDeviceNColor other = obj as PdfDeviceNColor;
            if (other == null)
            {
                return false;
            }

            // Colors from different color spaces never compare equal, even when their components
            // are equal.
            if (!ColorSpace.Equals(other.ColorSpace))
            {
                return false;
            }

            // Checked before the loop so that the index never runs past the shorter array.
            if (ColorComponents.Length != other.ColorComponents.Length)
            {
                return false;
            }

            bool equal = true;

            for (int i = 0; i < ColorComponents.Length; i++)
            {
                if (ColorComponents[i] != other.ColorComponents[i])
                {
                    equal = false;
                    break;
                }
            }

            return equal;
        }

        /// <summary>
        /// Returns <see cref="PdfDeviceNColor"/> instance hash code.
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode()
        {
            // Weights component i by 10^i: [0.2, 0.5] sums to 0.2 + 5 = 5.2 before the double's
            // own hash is taken.
            int multiplier = 1;
            double hashCode = 0;
            for (int i = 0; i < components.Length; i++)
            {
                hashCode += components[i] * multiplier;
                multiplier = multiplier * 10;
            }

            return hashCode.GetHashCode();
        }

        #endregion Public Methods

        #region Internal Methods

        /// <summary>
        /// Copies every component to dest at destOffset and returns how many were written, so dest
        /// needs that many free slots.
        /// </summary>
        internal override int GetComponents(double[] dest, int destOffset)
        {
            int l = components.Length;
            Array.Copy(components, 0, dest, destOffset, l);

            return l;
        }

        #endregion Internal Methods

        /// <summary>
        /// Returns a copy of the <see cref="PdfDeviceNColor"/> instance.
        /// </summary>
        /// <returns></returns>
        public override PdfColor Copy()
        {
            PdfDeviceNColor color = new PdfDeviceNColor(ColorSpace as PdfDeviceNColorSpace);
            // Assigning through the setter re-checks the length against the colorant names of the
            // same space.
            color.ColorComponents = new double[components.Length];
            Array.Copy(components, color.ColorComponents, components.Length);

            return color;
        }

        #endregion Methods

        #region Properties

        #region Public Properties

        /// <summary>
        /// Gets or sets the color component values.
        /// </summary>
        public double[] ColorComponents
        {
            get
            {
                return components;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("ColorComponents", "ColorComponents cannot be null.");
                }

                // The colorant count is read from the space at assignment time.
                PdfDeviceNColorSpace deviceNColorSpace = ColorSpace as PdfDeviceNColorSpace;

                if (value.Length != deviceNColorSpace.ColorantNames.Count)
                {
                    throw new ArgumentOutOfRangeException("ColorComponents", "ColorComponents length must be equal to the number of DeviceN colorant names.");
                }

                // Stores the caller's array itself, not a copy, so later edits to that array
                // change this color.
                components = value;
            }
        }

        #endregion Public Properties

        #endregion Properties
    }
}
