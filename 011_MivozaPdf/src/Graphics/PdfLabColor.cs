using System;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the color in Lab colorspace.
    /// </summary>
    public class PdfLabColor : PdfColor
    {
        /// <summary>
        /// L lies between 0 and 100; a and b are limited only by the colour space Range.
        /// </summary>
        private double lightness; //L color component
        private double aComponent; //a color component
        private double bComponent; //b color component

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfLabColor class that contains a Lab colorspace.
        /// </summary>
        /// <param name="colorSpace">The Lab colorspace.</param>
        public PdfLabColor(PdfLabColorSpace colorSpace) : base(colorSpace)
        {
        }

        /// <summary>
        /// Gets the L color component.
        /// </summary>
        public double L
        {
            get
            {
                return this.lightness;
            }
            set
            {
                // Lightness is checked against 0 to 100 whatever the colour space range is.
                if (value < 0 || value > 100)
                {
                    throw new ArgumentOutOfRangeException("L", "L cannot be less than 0 or greater than 100");
                }
                this.lightness = value;
            }
        }

        /// <summary>
        /// Gets the a color component.
        /// </summary>
        public double A
        {
            get
            {
                return this.aComponent;
            }
            set
            {
                PdfLabColorSpace labColorSpace = this.ColorSpace as PdfLabColorSpace;
                // With no Range on the space, any a value is accepted.
                if (labColorSpace.Range != null)
                {
                    // Entries 0 and 1 of Range bound a.
                    if (value < labColorSpace.Range[0] || value > labColorSpace.Range[1])
                    {
                        throw new ArgumentOutOfRangeException("A", "A cannot be outside the Lab colorspace range.");
                    }
                }
                this.aComponent = value;
            }
        }

        /// <summary>
        /// Gets the b color component.
        /// </summary>
        public double B
        {
            get
            {
                return this.bComponent;
            }
            set
            {
                PdfLabColorSpace labColorSpace = this.ColorSpace as PdfLabColorSpace;
                if (labColorSpace.Range != null)
                {
                    // Entries 2 and 3 of Range bound b.
                    if (value < labColorSpace.Range[2] || value > labColorSpace.Range[3])
                    {
                        throw new ArgumentOutOfRangeException("B", "B cannot be outside the Lab colorspace range.");
                    }
                }
                this.bComponent = value;
            }
        }

        /// <summary>
        /// This method determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">The object to compare with the current object.</param>
        public override bool Equals(object obj)
        {
            PdfLabColor other = obj as PdfLabColor;
            if (other == null)
            {
                return false;
            }
            if (!this.ColorSpace.Equals(other.ColorSpace))
            {
                return false;
            }
            return other.L == this.lightness && other.A == this.aComponent && other.B == this.bComponent;
        }

        /// <summary>
        /// Gets the hash-code value.
        /// </summary>        
        public override int GetHashCode()
        {
            // Weighted as L*100 + a*10 + b, so different colours can share a hash.
            return (this.lightness * 100.0 + this.A * 10.0 + this.B).GetHashCode();
        }

        public override PdfColor Copy()
        {
            PdfLabColor copy = new PdfLabColor(this.ColorSpace as PdfLabColorSpace);
            // The values go through the setters, so the copy is checked again against its own
            // space's range.
            copy.L = this.lightness;
            copy.A = this.aComponent;
            copy.B = this.bComponent;
            return copy;
        }

        
        internal override int GetComponents(double[] components, int offset)
        {
            components[offset] = this.lightness;
            components[offset + 1] = this.A;
            components[offset + 2] = this.B;
            // Three slots are written in L, a, b order.
            return 3;
        }
    }
}
