using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a width and height of a rectangle.
    /// </summary>
    public class PdfSize
    {
        /// <summary>
        /// No range checks: negative or zero sizes are stored as given.
        /// </summary>
        private double width;

        private double height;

        /// <summary>
        /// Initializes a new instance of the PdfSize class.
        /// </summary>
        public PdfSize()
        {
            width = 0;
            height = 0;
        }

        /// <summary>
        /// Initializes a new instance of the PdfSize class with the specified height and width.
        /// </summary>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        public PdfSize(double width, double height)
        {
            this.width = width;
            this.height = height;
        }

        /// <summary>
        /// Gets or sets the width of the rectangle.
        /// </summary>
        public double Width
        {
            get
            {
                return width;
            }
            set
            {
                width = value;
            }
        }

        /// <summary>
        /// Gets or sets the height of the rectangle.
        /// </summary>
        public double Height
        {
            get
            {
                return height;
            }
            set
            {
                height = value;
            }
        }

        /// <summary>
        /// Returns a string representation of this size structure.
        /// </summary>
        /// <returns>A string that contains the width and height.</returns>
        public override string ToString()
        {
            // Uses the current culture, so the decimal separator can vary between machines.
            return String.Format("[{0:0.########}, {1:0.########}]", width, height);
        }
    }
}
