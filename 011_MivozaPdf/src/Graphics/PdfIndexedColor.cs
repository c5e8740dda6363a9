using System;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the color in Indexed colorspace.
    /// </summary>
    public class PdfIndexedColor : PdfColor
    {
        /// <summary>
        /// The index is an entry in the colour table of the associated Indexed space.
        /// </summary>
        int colorIndex; //color value (color table index, integer, 0-255)   

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfIndexedColor class that contains the specified Indexed colorspace.
        /// </summary>
        /// <param name="colorSpace">The Indexed colorspace that associated with this color.</param>
        public PdfIndexedColor(PdfIndexedColorSpace colorSpace)
            : base(colorSpace)
        {
            // The null check runs after the base constructor has already been given the colour
            // space.
            if (colorSpace == null)
            {
                throw new ArgumentNullException("colorSpace", "colorSpace cannot be null");
            }
        }

        /// <summary>
        /// Gets the color index in the Indexed colorspace color table.
        /// </summary>
        public int ColorIndex
        {
            get
            {
                return this.colorIndex;
            }
            set
            {
                PdfIndexedColorSpace indexedColorSpace = this.ColorSpace as PdfIndexedColorSpace;
                // The range check tests the incoming value against the colour table size.
                if (value < 0 || value >= indexedColorSpace.ColorCount)
                {
                    throw new ArgumentOutOfRangeException("ColorIndex", "ColorIndex cannot be less than 0 or greater than number of colors defined in the colorspace.");
                }
                this.colorIndex = value;
            }
        }

        /// <summary>
        /// This method determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">The object to compare with the current object.</param>
        public override bool Equals(object obj)
        {
            PdfIndexedColor other = obj as PdfIndexedColor;
            if (other == null)
            {
                return false;
            }
            if (!other.ColorSpace.Equals(this.ColorSpace))
            {
                return false;
            }
            // Two colours are equal only if their colour spaces are equal and they use the same
            // table index.
            return other.ColorIndex == this.colorIndex;
        }

        /// <summary>
        /// Gets the hash-code value.
        /// </summary>        
        public override int GetHashCode()
        {
            // The hash uses only the index; colours from different spaces can collide, which
            // Equals still tells apart.
            return this.colorIndex.GetHashCode();
        }

        public override PdfColor Copy()
        {
            PdfIndexedColor copy = new PdfIndexedColor(this.ColorSpace as PdfIndexedColorSpace);
            copy.ColorIndex = this.ColorIndex;
            return copy;
        }

        
        internal override int GetComponents(double[] components, int offset)
        {
            // The index is written as a double and is later truncated to an int by the colour
            // space.
            components[offset] = this.colorIndex;
            return 1;
        }

    }
}
