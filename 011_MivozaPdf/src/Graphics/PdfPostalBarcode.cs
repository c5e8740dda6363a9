/*
 * Draws postal bar codes whose symbols are sequences of bar types instead of bar/space widths.
 * Each pattern element is one bar, one module wide, followed by a one-module space except after
 * the last element. Render finds the bar area inside the quiet zones and shrinks it by the caption
 * height when a caption is shown. It then draws every symbol through DrawSymbol with the
 * intercharacter gap between symbols, and finally draws the caption across the full width.
 */
using System;
using Mivoza.Pdf.Graphics.Text;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Base class for POSTNET, PLANET barcodes.
    /// </summary>
    public abstract class PdfPostalBarcode : Pdf1DBarcode
    {
        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfPostalBarcode class.
        /// </summary>
        public PdfPostalBarcode()
        { }

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfPostalBarcode class.
        /// </summary>
        /// <param name="data">The data to encode.</param>
        /// <exception cref="System.ArgumentOutOfRangeException">The data to encode is null or empty.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Invalid characters in data to encode.</exception>
        public PdfPostalBarcode(string data)
            : base(data)
        { }

        #region Protected Methods

        /// <summary>
        /// Initialize core members.
        /// </summary>
        protected override void Initialize()
        {
            // Only enables the check sum; this class sets no symbol table or allowed characters
            // here.
            this.enableCheckSum = true;
        }

        /// <summary>
        /// Renders a barcode.
        /// </summary>
        protected internal override void Render()
        {
            string encodedString = GetBarcodeSymbols();
            double barcodeWidth = GetBarcodeWidth();
            // Zero-width symbols mean nothing is drawn, not even the background.
            if (barcodeWidth == 0)
            {
                return;
            }

            double startX = 0.0;
            double startY = 0.0;
            double actualHeight = this.Height;
            double actualHeightPart = actualHeight - ((this.QuietZoneTop + this.QuietZoneBottom) * xDimension);
            double actualWidth = this.Width;
            double startPoint = this.Top + (this.QuietZoneTop * xDimension);
            string text = GetBarcodeText();
            if (this.barcodeTextPosition != PdfBarcodeTextPosition.None)
            {
                startX = font.GetTextWidth(text);
                startY = font.Size;
                // The caption takes the font size plus one unit. Example: Height 40, quiet zones
                // of 2 modules total at xDimension 1 and font size 8 leave 40 − 2 − 9 = 29 for the
                // bars.
                actualHeightPart = actualHeightPart - startY - 1;
                if ((barcodeTextPosition == PdfBarcodeTextPosition.Top) || (barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded))
                {
                    // Top captions push the bars below the caption band, which starts after the
                    // top zone.
                    startPoint = startPoint + startY + 1;
                }
            }

            if (backgroundColor != null)
            {
                painter.BuildNode(left, Top, actualWidth, actualHeight,
                                       backgroundColor);
            }

            double currentX = this.QuietZoneLeft * xDimension;

            for (int i = 0; i < encodedString.Length; i++)
            {
                double width = DrawSymbol(encodedString[i], currentX, startPoint, actualHeightPart, xDimension);
                // The intercharacter gap follows every symbol, including the last.
                currentX += width + intercharacterGapSize * xDimension;
            }

            if (this.barcodeTextPosition != PdfBarcodeTextPosition.None)
            {
                PdfStringVerticalAlign align = ((barcodeTextPosition == PdfBarcodeTextPosition.Top) ||
                                               (barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded)) ? PdfStringVerticalAlign.Top : PdfStringVerticalAlign.Bottom;

                // The caption box spans the full width from left, inside the top and bottom quiet
                // zones, aligned to its top or bottom.
                painter.DrawString(text, font, left,
                    this.Top + (this.QuietZoneTop * this.xDimension), this.Width, actualHeight -
                    ((this.QuietZoneTop + this.QuietZoneBottom) * this.xDimension), startX, align, textColor,
                    backgroundColor);
            }
        }

        /// <summary>
        /// Each pattern value sets a bar's vertical extent: 2 is full height, 1 is the lower half,
        /// 3 is the top 62.5%, 0 is the band from 37.5% to 62.5%, and 6 runs from 37.5% to the
        /// bottom. Other values draw nothing but still advance x. A five-element pattern spans 5
        /// bars and 4 spaces, 9 modules.
        /// </summary>
        internal override double DrawSymbol(char code, double x, double y, double height, double moduleWidth)
        {
            Pcl.BarcodeCharacter symbol = (Pcl.BarcodeCharacter)this.firstName[code];
            double xCord = x;
            x = left + x;
            if (symbol != null)
            {
                for (int i = 0; i < symbol.Pattern.Length; i++)
                {
                    if (symbol.Pattern[i] == 1)
                    {
                        painter.BuildNode(x + barWidthReduction / 2, y + height / 2,
                            moduleWidth - barWidthReduction, height / 2, barColor);
                    }
                    if (symbol.Pattern[i] == 2)
                    {
                        painter.BuildNode(x + barWidthReduction / 2, y,
                            moduleWidth - barWidthReduction, height, barColor);
                    }
                    if (symbol.Pattern[i] == 3)
                    {
                        painter.BuildNode(x + barWidthReduction / 2, y,
                            moduleWidth - barWidthReduction, 0.625 * height, barColor);
                    }
                    if (symbol.Pattern[i] == 0)
                    {
                        painter.BuildNode(x + barWidthReduction / 2, y + 0.375 * height,
                            moduleWidth - barWidthReduction, 0.25 * height, barColor);
                    }
                    if (symbol.Pattern[i] == 6)
                    {
                        painter.BuildNode(x + barWidthReduction / 2, y + 0.375 * height,
                            moduleWidth - barWidthReduction, 0.625 * height, barColor);
                    }
                    x += moduleWidth;
                    if (i != symbol.Pattern.Length - 1)
                    {
                        x += moduleWidth;
                    }
                }
            }
            return (x - left - xCord);
        }

        #endregion Protected Methods
    }
}
