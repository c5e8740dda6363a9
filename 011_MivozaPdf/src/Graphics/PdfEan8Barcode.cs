using System;
using System.Text;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents EAN8 1D barcode.
    /// </summary>
    public class PdfEan8Barcode : PdfEanBarcode
    {
        #region Construction

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfEan8Barcode class.
        /// </summary>
        public PdfEan8Barcode()
            : base()
        {

        }

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfEan8Barcode class.
        /// </summary>
        /// <param name="data">The data to encode.</param>
        /// <exception cref="System.ArgumentOutOfRangeException">The data to encode is null or empty.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Invalid characters in data to encode.</exception>
        public PdfEan8Barcode(string data)
            : base(data)
        {

        }

        #endregion Construction

        #region Protected Methods

        /// <summary>
        /// Initialize core members.
        /// </summary>
        protected override void Initialize()
        {
            base.Initialize();
            this.separateCheckDigit = false;
            this.splitData = true;
            // Seven data digits and a computed check digit make eight, split four and four.
            this.requiredLength = new int[1] { 7 };
            this.groupEncodeCount = 4;
            this.groupDisplayCount = 4;
        }

        /// <summary>
        /// An empty first digit makes the layout leave no margin for it and start the caption at
        /// index 0.
        /// </summary>
        protected override string GetFirstDigit()
        {
            return "";
        }


        /// <summary>
        /// All eight digits are encoded, so no leading digit is left out and no parity offset is
        /// added.
        /// </summary>
        protected override string GetDataToEncode(string originalData)
        {

            StringBuilder builder = new StringBuilder();
            for (int i = 0; i < 4; i++)
            {
                // Values 0 to 9 select the left-half base patterns without a parity offset.
                int digitvalue = originalData[i] - 48;
                builder.Append((char)digitvalue);
            }

            builder.Append(middleSymbol);

            builder.Append(originalData.Substring(4));

            return builder.ToString();
        }

        #endregion Protected Methods
    }
}
