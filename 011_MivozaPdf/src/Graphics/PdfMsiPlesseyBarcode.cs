using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the MSI or Plessey Barcode.
    /// </summary>
    public class PdfMsiPlesseyBarcode : Pdf1DBarcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfMsiPlesseyBarcode"/> class.
        /// </summary>
        public PdfMsiPlesseyBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfMsiPlesseyBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfMsiPlesseyBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            startSymbol = (Char)254;
            stopSymbol = (Char)255;
            enableCheckSum = true;
            allowedSymbols = "0123456789";
            // There is no gap between characters; each eight-element pattern already begins with a
            // bar and ends with a space.
            intercharacterGapSize = 0;

            #region Chars
            // Each pair of elements encodes one bit, 1-2 for 0 and 2-1 for 1, giving four bits for
            // the digit value.
            firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 1, 2, 1, 2, 1, 2, 1, 2 });
            firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 1, 2, 1, 2, 1, 2, 2, 1 });
            firstName['2'] = new BarcodeCharacter('2', 2, new byte[] { 1, 2, 1, 2, 2, 1, 1, 2 });
            firstName['3'] = new BarcodeCharacter('3', 3, new byte[] { 1, 2, 1, 2, 2, 1, 2, 1 });
            firstName['4'] = new BarcodeCharacter('4', 4, new byte[] { 1, 2, 2, 1, 1, 2, 1, 2 });
            firstName['5'] = new BarcodeCharacter('5', 5, new byte[] { 1, 2, 2, 1, 1, 2, 2, 1 });
            firstName['6'] = new BarcodeCharacter('6', 6, new byte[] { 1, 2, 2, 1, 2, 1, 1, 2 });
            firstName['7'] = new BarcodeCharacter('7', 7, new byte[] { 1, 2, 2, 1, 2, 1, 2, 1 });
            firstName['8'] = new BarcodeCharacter('8', 8, new byte[] { 2, 1, 1, 2, 1, 2, 1, 2 });
            firstName['9'] = new BarcodeCharacter('9', 9, new byte[] { 2, 1, 1, 2, 1, 2, 2, 1 });

            firstName[startSymbol] = new BarcodeCharacter(startSymbol, 0, new byte[] { 2, 1 });
            firstName[stopSymbol] = new BarcodeCharacter(stopSymbol, 0, new byte[] { 1, 2, 1 });
            #endregion
        }

        protected internal override Char[] GetCheckSumSymbols()
        {
            if (enableCheckSum)
            {
                Char[] chs = new Char[1];

                Int32 sum = 0;
                Int32 weight = 2;

                // The weights run 2 to 7 starting from the rightmost digit and then repeat.
                for (Int32 i = this.data.Length - 1; i >= 0; i--)
                {
                    Int32 num = (Int32)this.data[i] - 48;
                    sum += num * weight;
                    weight++;

                    if (weight > 7)
                        weight = 2;
                }

                // Results of 10 or 11 need care: 11 becomes '0', and 10 (a remainder of 1) is
                // written as the two digits "10". For "1", the sum is 2 and the check digit is
                // 11 - 2 = 9.
                if (sum % 11 == 0)
                    chs[0] = '0';
                else if (sum % 11 == 1)
                    return new Char[] { '1', '0' };
                else
                    chs[0] = (Char)(48 + (11 - sum % 11));

                return chs;
            }
            else
                return null;
        }
    }
}
