using System;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the color in ICCBased colorspace.
    /// </summary>
    public class PdfIccColor : PdfColor
    {
        double[] colorComponents;
                
        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfIccColor class that contains the specified ICCBased colorspace.
        /// </summary>
        /// <param name="colorSpace">The ICCBased colorspace that associated with this color.</param>
        public PdfIccColor(PdfIccColorSpace colorSpace) : base(colorSpace)
        {
            // The null check runs after the base constructor has already been given the colour
            // space.
            if (colorSpace == null)
            {
                throw new ArgumentNullException("colorSpace", "colorSpace cannot be null");
            }
        }

        /// <summary>
        /// Gets the color component values.
        /// </summary>
        public double[] ColorComponents
        {
            get
            {
                return this.colorComponents;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("ColorComponents", "ColorComponents cannot be null.");
                }
                PdfIccColorSpace iccColorSpace = this.ColorSpace as PdfIccColorSpace;
                // The array length must equal the /N entry of the profile stream, for example
                // three values for N = 3.
                if (value.Length != iccColorSpace.ColorComponents)
                {
                    throw new ArgumentOutOfRangeException("ColorComponents", "ColorComponents length must be equal to number of color components defined on the ICC colorspace.");
                }
                // The array is stored, not copied, so later changes by the caller show through.
                this.colorComponents = value;
            }
        }


        /// <summary>
        /// This method determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">The object to compare with the current object.</param>
        public override bool Equals(object obj)
        {
            PdfIccColor other = obj as PdfIccColor;
            if (other == null)
            {
                return false;
            }
            if (!this.ColorSpace.Equals(other.ColorSpace))
            {
                return false;
            }
            // Comparing before ColorComponents is set throws, because the array is still null.
            if (colorComponents.Length != other.ColorComponents.Length)
            {
                return false;
            }
            bool equal = true;
            for (int i = 0; i < colorComponents.Length; i++)
            {
                if (colorComponents[i] != other.ColorComponents[i])
                {
                    equal = false;
                    break;
                }
            }
            return equal;
        }

        /// <summary>
        /// Gets the hash-code value.
        /// </summary>        
        public override int GetHashCode()
        {
            // Component i is weighted by 10^i, so (0.1, 0.2) gives 0.1 + 2.0 = 2.1 before hashing.
            int factor = 1;
            double sum = 0;
            for (int i = 0; i < colorComponents.Length; i++)
            {
                sum += this.colorComponents[i] * factor;
                factor *= 10;
            }
            return sum.GetHashCode();
        }


        internal override int GetComponents(double[] components, int offset)
        {
            int count = this.colorComponents.Length;
            // Copies all stored components and returns how many were written.
            Array.Copy(this.colorComponents, 0, components, offset, count);
            return count;
        }

        public override PdfColor Copy()
        {
            PdfIccColor copy = new PdfIccColor(this.ColorSpace as PdfIccColorSpace);
            copy.ColorComponents = new double[this.colorComponents.Length];
            Array.Copy(this.colorComponents, copy.ColorComponents, this.colorComponents.Length);
            return copy;
        }
    }
}
