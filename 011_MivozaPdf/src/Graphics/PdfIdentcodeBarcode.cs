using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the Identcode Barcode.
    /// </summary>
    public class PdfIdentcodeBarcode : PdfCode25InterleavedBarcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIdentcodeBarcode"/> class.
        /// </summary>
        public PdfIdentcodeBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIdentcodeBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfIdentcodeBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            base.Initialize();

            // Exactly 11 data digits are accepted, and the check digit makes 12.
            requiredLength = new int[] { 11 };
            showCheckSum = true;
        }

        protected internal override Char[] GetCheckSumSymbols()
        {
            Char[] chs = new Char[1];
            Int32 sum = 0;
            Int32[] weightFactor = new Int32[] { 4, 9 };

            // Digits are weighted 4, 9, 4, 9 from the left and assumed to be ASCII digits. For
            // "12", 1*4 + 2*9 = 22.
            for (Int32 i = 0; i < this.data.Length; i++)
                sum += ((Int32)this.data[i] - 48) * weightFactor[i % 2];

            sum %= 10;
            // The inner modulo maps a sum ending in 0 to check digit 0, not 10. For 22, (10 - 2) %
            // 10 = 8.
            sum = (10 - sum) % 10;

            chs[0] = (Char)(48 + sum);

            return chs;
        }

        protected override String GetBarcodeText()
        {
            String data = base.GetBarcodeText();
            // Needs at least 12 characters, as 11 digits plus check digit, or Substring throws;
            // prints as "12.345 678.901 2".
            data = data.Substring(0, 2) + "." + data.Substring(2, 3) + " " + data.Substring(5, 3) + "." + data.Substring(8, 3) + " " + data.Substring(11, 1);
            return data;
        }
    }
}
