/*
 * Configures the PLANET postal symbology on PdfPostalBarcode. Initialize runs the base setup, then
 * replaces the start and stop symbols, the allowed digits, the accepted lengths and the firstName
 * table with PostalBarcodeCharacter entries. While enableCheckSum is set, GetCheckSumSymbols adds
 * one check digit computed from the plain digit sum; otherwise it returns null.
 */
using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the PLANET Barcode.
    /// </summary>
    public class PdfPlanetBarcode : PdfPostalBarcode
    {

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPlanetBarcode"/> class.
        /// </summary>
        public PdfPlanetBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPlanetBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfPlanetBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            // The base call comes first, so the assignments below override anything the base sets
            // for the same fields.
            base.Initialize();

            // Start and stop share '*', so the single '*' entry in firstName serves both ends.
            startSymbol = '*';
            stopSymbol = '*';
            enableCheckSum = true;
            allowedSymbols = "0123456789";
            // Accepts 11 or 13 digits; with the check digit the symbol holds 12 or 14.
            requiredLength = new int[] { 11, 13 };

            firstName['0'] = new PostalBarcodeCharacter('0', 0, new byte[] { 1, 1, 2, 2, 2 });
            firstName['1'] = new PostalBarcodeCharacter('1', 1, new byte[] { 2, 2, 2, 1, 1 });
            firstName['2'] = new PostalBarcodeCharacter('2', 2, new byte[] { 2, 2, 1, 2, 1 });
            firstName['3'] = new PostalBarcodeCharacter('3', 3, new byte[] { 2, 2, 1, 1, 2 });
            firstName['4'] = new PostalBarcodeCharacter('4', 4, new byte[] { 2, 1, 2, 2, 1 });
            firstName['5'] = new PostalBarcodeCharacter('5', 5, new byte[] { 2, 1, 2, 1, 2 });
            firstName['6'] = new PostalBarcodeCharacter('6', 6, new byte[] { 2, 1, 1, 2, 2 });
            firstName['7'] = new PostalBarcodeCharacter('7', 7, new byte[] { 1, 2, 2, 2, 1 });
            firstName['8'] = new PostalBarcodeCharacter('8', 8, new byte[] { 1, 2, 2, 1, 2 });
            firstName['9'] = new PostalBarcodeCharacter('9', 9, new byte[] { 1, 2, 1, 2, 2 });
            firstName['*'] = new PostalBarcodeCharacter('*', 0, new byte[] { 2 });
        }

        protected internal override Char[] GetCheckSumSymbols()
        {
            if (enableCheckSum)
            {
                Char[] chs = new Char[1];

                Int32 sum = 0;

                for (Int32 i = this.data.Length - 1; i >= 0; i--)
                {
                    Int32 num = (Int32)this.data[i] - 48;
                    sum += num;
                }

                // The check digit brings the digit sum up to a multiple of 10; a remainder of 0 is
                // handled separately because 10 - 0 would give 10, which is not a digit. For
                // 12345678901 the sum is 46, and 46 % 10 = 6, so the check digit is '4'.
                if (sum % 10 == 0)
                    chs[0] = '0';
                else
                    chs[0] = (Char)(48 + (10 - sum % 10));

                return chs;
            }
            else
                return null;
        }
    }
}
