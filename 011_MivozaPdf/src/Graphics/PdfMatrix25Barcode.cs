/*
 * Configures a Matrix 2/5 symbology on PdfCode25Barcode by filling firstName in Initialize. It
 * adds ten digit entries and one entry shared by the start and stop positions. Only digits are
 * allowed as data, and the start/stop character (Char)255 is not a digit, so it cannot clash with
 * a data key.
 */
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
            // Start and stop are the same character, so the single firstName entry keyed by
            // stopSymbol is also the one found for startSymbol; giving them different values would
            // need a second entry.
            Char startSymbol = (Char)255;
            Char stopSymbol = (Char)255;
            // The base. prefix is needed because the locals above hide the inherited fields of the
            // same names.
            base.startSymbol = startSymbol;
            base.stopSymbol = stopSymbol;

            allowedSymbols = "0123456789";
            wideToNarrowRatio = 2;

            #region Chars
            firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 1, 1, 2, 2, 1 });
            firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 2, 1, 1, 1, 2 });
            firstName['2'] = new BarcodeCharacter('2', 2, new byte[] { 1, 2, 1, 1, 2 });
            firstName['3'] = new BarcodeCharacter('3', 3, new byte[] { 2, 2, 1, 1, 1 });
            firstName['4'] = new BarcodeCharacter('4', 4, new byte[] { 1, 1, 2, 1, 2 });
            firstName['5'] = new BarcodeCharacter('5', 5, new byte[] { 2, 1, 2, 1, 1 });
            firstName['6'] = new BarcodeCharacter('6', 6, new byte[] { 1, 2, 2, 1, 1 });
            firstName['7'] = new BarcodeCharacter('7', 7, new byte[] { 1, 1, 1, 2, 2 });
            firstName['8'] = new BarcodeCharacter('8', 8, new byte[] { 2, 1, 1, 2, 1 });
            firstName['9'] = new BarcodeCharacter('9', 9, new byte[] { 1, 2, 1, 2, 1 });

            firstName[stopSymbol] = new BarcodeCharacter(stopSymbol, 0, new byte[] { 2, 1, 1, 1, 1 });
            #endregion
        }
    }
}
