using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the Matrix2/5 Barcode.
    /// </summary>
    public class PdfMatrix25Barcode : PdfCode25Barcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfMatrix25Barcode"/> class.
        /// </summary>
        public PdfMatrix25Barcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfMatrix25Barcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfMatrix25Barcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            // Start and stop are the same character, so the single entry set below serves both.
            Char startSymbol = (Char)255;
            Char stopSymbol = (Char)255;
            base.startSymbol = startSymbol;
            base.stopSymbol = stopSymbol;

            allowedSymbols = "0123456789";
            // Width value 2 in the patterns below is drawn at this multiple of the narrow width.
            wideToNarrowRatio = 2;

            #region Chars
            // Five elements per digit, alternating bar and space, with two wide elements in each
            // digit.
            firstName['0'] = new DomainProvider('0', 0, new byte[] { 1, 1, 2, 2, 1 });
            firstName['1'] = new DomainProvider('1', 1, new byte[] { 2, 1, 1, 1, 2 });
            firstName['2'] = new DomainProvider('2', 2, new byte[] { 1, 2, 1, 1, 2 });
            firstName['3'] = new DomainProvider('3', 3, new byte[] { 2, 2, 1, 1, 1 });
            firstName['4'] = new DomainProvider('4', 4, new byte[] { 1, 1, 2, 1, 2 });
            firstName['5'] = new DomainProvider('5', 5, new byte[] { 2, 1, 2, 1, 1 });
            firstName['6'] = new DomainProvider('6', 6, new byte[] { 1, 2, 2, 1, 1 });
            firstName['7'] = new DomainProvider('7', 7, new byte[] { 1, 1, 1, 2, 2 });
            firstName['8'] = new DomainProvider('8', 8, new byte[] { 2, 1, 1, 2, 1 });
            firstName['9'] = new DomainProvider('9', 9, new byte[] { 1, 2, 1, 2, 1 });

            // Both ends draw this pattern, because startSymbol equals stopSymbol.
            firstName[stopSymbol] = new DomainProvider(stopSymbol, 0, new byte[] { 2, 1, 1, 1, 1 });
            #endregion
        }
    }
}
