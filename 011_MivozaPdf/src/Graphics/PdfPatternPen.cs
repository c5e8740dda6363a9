using System;
using System.Linq;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Provides access to line drawing methods on Pdf page content with pattern fill.
    /// </summary>
    public class PdfPatternPen : PdfPen
    {
        /// <summary>
        /// Initializes a new instance of PdfPatternPen class.
        /// </summary>
        /// <param name="color">Pattern color to use with this pen.</param>
        /// <param name="width">Width of the pen.</param>
        public PdfPatternPen(PdfPatternColor color, double width)
            : base(color, width)
        {
        }

        /// <summary>
        /// Initializes a new instance of the PdfPatternPen class and applies all settings of specified pattern pen.
        /// </summary>
        /// <param name="pen">The pen from which settings are applied.</param>
        public PdfPatternPen(PdfPatternPen pen)
            : base(pen)
        {
        }

        /// <summary>
        /// Gets or set color of the pen.
        /// </summary>
        public override PdfColor Color
        {
            get
            {
                return color;
            }
            set
            {
                // Unlike the base pen, a pattern pen never takes a null color.
                if (value == null)
                {
                    throw new ArgumentNullException("Color", "Pattern color cannot be null.");
                }
                var pc = value as PdfPatternColor;
                if (pc == null)
                {
                    throw new ArgumentException("Only a pattern color can be used with a pattern pen.");
                }
                color = value;
            }
        }

        /// <summary>
        /// Used only for uncolored patterns; null is allowed, and pattern colors are refused to
        /// avoid nesting patterns.
        /// </summary>
        PdfColor uncoloredPatternPaintColor;
        /// <summary>
        /// Gets or set the color that will be applied to an uncolored pattern. 
        /// Color set is ignored when the pattern is a colored one.
        /// </summary>
        public PdfColor UncoloredPatternPaintColor
        {
            get
            {
                return uncoloredPatternPaintColor;
            }
            set
            {
                if (value is PdfPatternColor)
                {
                    throw new ArgumentException("The paint color for an uncolored pattern cannot be another pattern color.");
                }
                uncoloredPatternPaintColor = value;
            }
        }
    }
}
