using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Provides access to PdfPage.DrawString(String, PdfStringAppearanceOptions, PdfPoint) and PdfPage.DrawString(String, PdfStringAppearanceOptions, PdfStandardRectangle) methods parameter options for Pdf string drawing.
    /// </summary>
    public class PdfStringAppearanceOptions
    {

        /// <summary>
        /// Initializes a new instance of the PdfStringAppearanceOptions class.
        /// </summary>
        public PdfStringAppearanceOptions()
        {
            // Font and pen start as null; only the brush gets a default, plain black RGB.
            font = null;
            pen = null;
            brush = new PdfBrush(new PdfRgbColor(0, 0, 0));
        }

        /// <summary>
        /// Initializes a new instance of the PdfStringOptions class with the specified values.
        /// </summary>
        /// <param name="font">Font to use to draw text.</param>
        /// <param name="pen">Pen to use to stroke the boundary of the text.</param>
        /// <param name="brush">Brush to use to paint the text.</param>
        public PdfStringAppearanceOptions(PdfFont font, PdfPen pen, PdfBrush brush)
        {
            // Values are stored as given; nulls are accepted and no copies are made.
            this.font = font;
            this.pen = pen;
            this.brush = brush;
        }

        PdfFont font;

        /// <summary>
        /// Gets or sets font to use to draw the text.
        /// </summary>
        public PdfFont Font
        {
            get { return font; }
            set { font = value; }
        }

        PdfPen pen;

        /// <summary>
        /// Gets or sets pen to use to stroke the boundary of the text.
        /// </summary>
        public PdfPen Pen
        {
            get { return pen; }
            set { pen = value; }
        }

        PdfBrush brush;

        /// <summary>
        /// Gets or sets brush to use to paint the text.
        /// </summary>
        public PdfBrush Brush
        {
            get { return brush; }
            set { brush = value; }
        }
    }
}
