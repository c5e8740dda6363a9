using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the Leitcode Barcode.
    /// </summary>
    public class PdfLeitcodeBarcode : PdfCode25InterleavedBarcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfLeitcodeBarcode"/> class.
        /// </summary>
        public PdfLeitcodeBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfLeitcodeBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfLeitcodeBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            base.Initialize();

            // Exactly 13 data digits are accepted, plus a check digit.
            requiredLength = new int[] { 13 };
            showCheckSum = true;
        }

        protected internal override Char[] GetCheckSumSymbols()
        {
            Char[] chs = new Char[1];
            Int32 sum = 0;
            // Uses the same 4/9 weighting as Identcode, over 13 digits.
            Int32[] weightFactor = new Int32[] { 4, 9 };

            for (Int32 i = 0; i < this.data.Length; i++)
                sum += ((Int32)this.data[i] - 48) * weightFactor[i % 2];

            sum %= 10;
            sum = (10 - sum) % 10;

            chs[0] = (Char)(48 + sum);

            return chs;
        }

        protected override String GetBarcodeText()
        {
            String data = base.GetBarcodeText();
            // Needs at least 14 characters or Substring throws; prints as "12345.678 901.23 4".
            data = data.Substring(0, 5) + "." + data.Substring(5, 3) + " " + data.Substring(8, 3) + "." + data.Substring(11, 2) + " " + data.Substring(13, 1);
            return data;
        }
    }
}
