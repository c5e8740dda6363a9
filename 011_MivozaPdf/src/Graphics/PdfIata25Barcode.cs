/*
 * Configures an IATA 2/5 symbology on top of PdfCode25Barcode by filling the firstName character
 * table inside Initialize. The table holds the digits 0–9 plus separate start and stop entries,
 * each mapped to a BarcodeCharacter with its own pattern. Data may only contain digits. The start
 * and stop characters are not digits, so their firstName keys never collide with a data key.
 */
using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the IATA 2/5 Barcode.
    /// </summary>
    public class PdfIata25Barcode : PdfCode25Barcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIata25Barcode"/> class.
        /// </summary>
        public PdfIata25Barcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIata25Barcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfIata25Barcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            // These locals have the same names as the inherited startSymbol and stopSymbol fields,
            // so the assignments below need the base. prefix; without it, each local would just be
            // assigned to itself and the fields would stay unchanged.
            Char startSymbol = 'þ';
            Char stopSymbol = 'ÿ';

            base.startSymbol = startSymbol;
            base.stopSymbol = stopSymbol;

            allowedSymbols = "0123456789";
            wideToNarrowRatio = 2;

            #region Chars
            firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 1, 1, 1, 1, 2, 1, 2, 1, 1 });
            firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 2, 1, 1, 1, 1, 1, 1, 1, 2 });
            firstName['2'] = new BarcodeCharacter('2', 2, new byte[] { 1, 1, 2, 1, 1, 1, 1, 1, 2 });
            firstName['3'] = new BarcodeCharacter('3', 3, new byte[] { 2, 1, 2, 1, 1, 1, 1, 1, 1 });
            firstName['4'] = new BarcodeCharacter('4', 4, new byte[] { 1, 1, 1, 1, 2, 1, 1, 1, 2 });
            firstName['5'] = new BarcodeCharacter('5', 5, new byte[] { 2, 1, 1, 1, 2, 1, 1, 1, 1 });
            firstName['6'] = new BarcodeCharacter('6', 6, new byte[] { 1, 1, 2, 1, 2, 1, 1, 1, 1 });
            firstName['7'] = new BarcodeCharacter('7', 7, new byte[] { 1, 1, 1, 1, 1, 1, 2, 1, 2 });
            firstName['8'] = new BarcodeCharacter('8', 8, new byte[] { 2, 1, 1, 1, 1, 1, 2, 1, 1 });
            firstName['9'] = new BarcodeCharacter('9', 9, new byte[] { 1, 1, 2, 1, 1, 1, 2, 1, 1 });

            // Start and stop use two different characters, so each needs its own firstName entry;
            // both carry the value 0 rather than a digit value.
            firstName[startSymbol] = new BarcodeCharacter(startSymbol, 0, new byte[] { 1, 1, 1 });
            firstName[stopSymbol] = new BarcodeCharacter(stopSymbol, 0, new byte[] { 2, 1, 1 });
            #endregion
        }
    }
}
