using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Brush.
    /// </summary>
    public class PdfBrush
    {
        #region Construction

        /// <summary>
        /// Initializes a new instance of the PdfBrush class.
        /// </summary>
        public PdfBrush()
            : this(new PdfRgbColor((byte)0, (byte)0, (byte)0))
        {
            // NOTE: Black by default.
        }

        /// <summary>
        /// Initializes a new instance of the PdfBrush class.
        /// </summary>
        public PdfBrush(PdfColor color)
        {
            // This goes through the property, so the constructor rejects pattern colors the same
            // way the setter does.
            Color = color;
        }

        #endregion

        #region Protected fields

        /// <summary>
        /// Brush color.
        /// </summary>
        protected PdfColor color;

        #endregion

        #region Public properties

        /// <summary>
        /// Gets or sets brush color.
        /// </summary>
        public virtual PdfColor Color
        {
            get { return (color); }
            set
            {
                // Pattern colors are refused here; a brush of this class only carries plain
                // colors, and a null color is accepted.
                PdfPatternColor patternColor = value as PdfPatternColor;
                if (patternColor != null)
                {
                    throw (new ArgumentException("A pattern color can be used only with a pattern brush."));
                }
                color = value;
            }
        }

        #endregion
    }
}
