namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Graphics;

    /// <summary>
    /// Draws a barcode's bars and caption on the graphics it is given.
    /// </summary>
    internal class OutlineInfo
    {
        /// <summary>
        /// The graphics the barcode is drawn on.
        /// </summary>
        internal PdfGraphics DisableActivator { get; set; }

        /// <summary>
        /// Fills a rectangle (a bar, a module or the background).
        /// </summary>
        internal void BuildNode(double left, double top, double width, double height, PdfColor color)
        {
            this.DisableActivator.DrawRectangle(new PdfBrush(color), left, top, width, height);
        }

        /// <summary>
        /// Writes the caption centred across the barcode width, at the top or bottom of its height.
        /// </summary>
        internal void DisconnectEditor(string text, PdfFont font, double left, double top, double width, double height, double textHeight, PdfStringVerticalAlign align, PdfColor textColor, PdfColor backgroundColor)
        {
            this.DrawString(text, font, left, top, width, height, textHeight, PdfStringHorizontalAlign.Center, align, textColor, backgroundColor);
        }

        /// <summary>
        /// Writes a caption part centred in its box.
        /// </summary>
        internal void DrawString(string text, PdfFont font, double left, double top, double width, double height, double textHeight, PdfStringVerticalAlign align, PdfColor textColor, PdfColor backgroundColor)
        {
            this.DrawString(text, font, left, top, width, height, textHeight, PdfStringHorizontalAlign.Center, align, textColor, backgroundColor);
        }

        /// <summary>
        /// Writes a caption part aligned in its box.
        /// </summary>
        internal void DrawString(string text, PdfFont font, double left, double top, double width, double height, double textHeight, PdfStringHorizontalAlign horizontalAlign, PdfStringVerticalAlign align, PdfColor textColor, PdfColor backgroundColor = null)
        {
            PdfStringAppearanceOptions appearance = new PdfStringAppearanceOptions();
            appearance.Font = font;
            appearance.Brush = new PdfBrush(textColor);

            PdfStringLayoutOptions layout = new PdfStringLayoutOptions();
            layout.X = left;
            layout.Y = top;
            layout.Width = width;
            layout.Height = height;
            layout.HorizontalAlign = horizontalAlign;
            layout.VerticalAlign = align;

            this.DisableActivator.DrawString(text, appearance, layout);
        }
    }
}
