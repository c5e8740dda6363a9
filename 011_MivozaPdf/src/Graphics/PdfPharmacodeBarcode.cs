using System;
using System.Text;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the Pharmacode or Laetus Pharmacode Barcode.
    /// </summary>
    public class PdfPharmacodeBarcode : Pdf1DBarcode
    {

        /// <summary>
        /// Width of a wide bar relative to a narrow bar.
        /// </summary>
        private const double defaultWideNarrowRatio = 3;
        /// <summary>
        /// Default gap between bars, in millimetres, as set through IntercharacterSpaceSize.
        /// </summary>
        private const double defaultIntercharacterGapSize = 2.7999999523162842;
        private const double defaultXDimension = 1.440000057220459;

        /// <summary>
        /// This field shadows nothing in the shown code and is used only by DrawSymbol.
        /// </summary>
        protected double wideToNarrowRatio;

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPharmacodeBarcode"/> class.
        /// </summary>
        public PdfPharmacodeBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPharmacodeBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfPharmacodeBarcode(string data)
            : base(data)
        {
        }

        /// <summary>
        /// Gets or sets ratio of wide bar relative narrow bar.
        /// </summary>
        public double WideToNarrowRatio
        {
            get
            {
                return this.wideToNarrowRatio;
            }
            set
            {
                this.wideToNarrowRatio = value;
            }
        }

        /// <summary>
        /// Gets or sets the space between individual bars in millimeters.
        /// </summary>
        public double IntercharacterSpaceSize
        {
            get
            {
                return intercharacterGapSize;
            }
            set
            {
                this.intercharacterGapSize = value;
            }
        }

        protected override void Initialize()
        {
            startSymbol = default(Char);
            stopSymbol = default(Char);
            xDimension = defaultXDimension;

            wideToNarrowRatio = defaultWideNarrowRatio;
            intercharacterGapSize = defaultIntercharacterGapSize;
            allowedSymbols = "0123456789";

            #region Chars

            // The pattern length doesn't matter; only whether the first byte is greater than 1
            // selects a wide bar.
            firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 3 });
            firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 1 });

            #endregion
        }

        internal override double DrawSymbol(Char symbol, double position, double top, double height, double barWidth)
        {
            BarcodeCharacter pdfBarcodeCharAbstract = (BarcodeCharacter)this.firstName[symbol];
            double num = position;
            // The position is made absolute for drawing, and the return value converts it back to
            // the width consumed.
            position = this.left + position;

            if (pdfBarcodeCharAbstract.Pattern[0] > 1)
            {
                // The bar is narrowed by barWidthReduction and centred by shifting half of that
                // amount.
                this.painter.BuildNode(position + this.barWidthReduction / 2, top, barWidth * this.wideToNarrowRatio - this.barWidthReduction, height, this.barColor);
                position += barWidth * this.wideToNarrowRatio;
            }
            else
            {
                this.painter.BuildNode(position + this.barWidthReduction / 2, top, barWidth - this.barWidthReduction, height, this.barColor);
                position += barWidth;
            }

            return position - this.left - num;
        }

        protected override string GetDataToEncode(string originalData)
        {
            // This is a bijective base-2 conversion in which even steps give '0' (wide) and odd
            // steps give '1' (narrow), least significant bit first. For 3, the digit is odd, so
            // "1" and (3-1)/2=1; then odd again, so "11" and 0. The result is narrow, narrow.
            int num = int.Parse(originalData);

            StringBuilder stringBuilder = new StringBuilder();
            // Input 0 would give an empty string, but ValidateData rejects it.
            while (num != 0)
            {
                if (num % 2 == 0)
                {
                    stringBuilder.Insert(0, "0");
                    num = (num - 2) / 2;
                }
                else
                {
                    stringBuilder.Insert(0, "1");
                    num = (num - 1) / 2;
                }
            }
            return stringBuilder.ToString();
        }

        protected internal override bool ValidateData(string rawData)
        {
            bool flag = base.ValidateData(rawData);
            if (flag)
            {
                int num = int.Parse(rawData);
                // 3 is the smallest value giving two bars, and 131070 gives sixteen wide bars, the
                // upper limit allowed here.
                flag = (num >= 3 && num <= 131070);
            }
            return flag;
        }
    }
}
