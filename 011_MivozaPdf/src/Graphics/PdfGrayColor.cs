using System;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the color in DeviceGray colorspace.
    /// </summary>
    public class PdfGrayColor : PdfColor
    {
        /// <summary>
        /// The gray level lies between 0 and 1 when set through G; the constructor does not check
        /// it.
        /// </summary>
        private double gray; //gray component (0-1).

        /// <summary>
        /// Initializes a new instance of the PdfGrayColor class using default values (G=0).
        /// </summary>
        public PdfGrayColor()
            : base(new PdfGrayColorSpace())
        {
            this.gray = 0;
        }

        /// <summary>
        /// Initializes a new instance of the PdfGrayColor class using the specified gray component.
        /// </summary>
        /// <param name="g">A new gray level. The value must be in range between 0 and 1.</param>
        public PdfGrayColor(double g) : this()
        {
            // The constructor stores g without the range check that the G setter applies.
            this.gray = g;
        }

        /// <summary>
        /// Gets the value of gray component. The range of values is 0-1.
        /// </summary>
        public double G
        {
            get
            {
                return this.gray;
            }             
            set
            {
                // Values outside 0 to 1 are rejected, so 1.5 throws instead of being clamped.
                if (value < 0 || value > 1)
                {
                    throw new ArgumentOutOfRangeException("G", "G cannot be less than 0 or greater than 1");
                }
                this.gray = value;
            }
        }

        /// <summary>
        /// This method determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">The object to compare with the current object.</param>
        public override bool Equals(object obj)
        {
            PdfGrayColor other = obj as PdfGrayColor;
            if (other == null)
            {
                return false;
            }
            // Equality is exact floating-point comparison, so 0.1 and 0.1000001 are different
            // colours.
            return other.gray == this.gray;
        }

        /// <summary>
        /// Gets the hash-code value.
        /// </summary>        
        public override int GetHashCode()
        {
            return this.gray.GetHashCode();
        }

        /// <summary>
        /// Creates a copy of the current color.
        /// </summary>
        /// <returns>A copy of the current color.</returns>
        public override PdfColor Copy()
        {
            PdfGrayColor copy = new PdfGrayColor(this.gray);
            return copy;
        }

        
        /// <summary>
        /// Writes the single gray component at offset and returns 1, the number of slots used.
        /// </summary>
        internal override int GetComponents(double[] components, int offset)
        {
            components[offset] = this.gray;
            return 1;
        }
    }
}
