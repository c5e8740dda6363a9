using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Class representing FedEx Ground 96 barcode.
    /// </summary>
    public class PdfFedExGround96Barcode : PdfCode128CBarcode
    {
        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfFedExGround96Barcode class.
        /// </summary>
        public PdfFedExGround96Barcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfFedExGround96Barcode class.
        /// </summary>
        /// <param name="data">The data to encode.</param>
        /// <exception cref="System.ArgumentOutOfRangeException">The data to encode is null or empty.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Invalid characters in data to encode.</exception>
        public PdfFedExGround96Barcode(string data)
            : base(data)
        {
        }

        #region Private methods

        /// <summary>
        /// Initialize core members.
        /// </summary>
        protected override void Initialize()
        {
            base.Initialize();
            allowedSymbols = "0123456789";
            requiredLength = new int[1] { 21 };
            showCheckSum = true;
            enableCheckSum = true;
        }

        /// <summary>
        /// Gets the text to show under the barcode.
        /// </summary>
        /// <returns>Returns text to show under the barcode.</returns>
        protected override string GetBarcodeText()
        {
            string desired = GetDataForChecksum();

            // For 22 characters this gives "(7) 7 8", for example "(1234567) 8901234 56789012".
            return string.Concat('(', desired.Substring(0, 7), ") ", desired.Substring(7, 7), " ", desired.Substring(14));
        }

        /// <summary>
        /// Gets the data to use when calculating the checksum.
        /// </summary>
        /// <returns>Returns the data to calculate the checksum.</returns>
        protected internal override string GetDataForChecksum()
        {

            string localString;
            // Only characters 7 to 20 are weighted; the first seven take no part in the check
            // digit.
            localString = data.Substring(7, 14);

            int odds = 0;
            int evens = 0;
            for (int i = 0; i < localString.Length; i++)
            {
                // Even positions get weight 1 and odd positions weight 3.
                if (i % 2 == 0)
                {
                    odds += (localString[i] - 48);
                }
                else
                {
                    evens += (3 * (localString[i] - 48));
                }
            }

            int checkDigit = (odds + evens) % 10;
            // The outer % 10 makes a sum that divides by ten give 0 instead of 10.
            checkDigit = (10 - checkDigit) % 10;
            return data + (char)(checkDigit + 48);
        }

        /// <summary>
        /// The Code 128 check symbol: the FNC1 that follows the start symbol takes weight 1, so the
        /// digit pairs are weighted from 2 on.
        /// </summary>
        protected internal override char[] GetCheckSumSymbols()
        {
            return new[] { GetFnc1CheckSymbol(GetDataForChecksum()) };
        }

        /// <summary>
        /// Gets barcode symbols.
        /// </summary>
        /// <returns>Returns barcode symbols.</returns>
        protected override string GetBarcodeSymbols()
        {
            String start = startSymbol > 0 && showStartStopCharacters ? new string(startSymbol, 1) : "";
            String stop = stopSymbol > 0 && showStartStopCharacters ? new string(stopSymbol, 1) : "";

            string fnc = new string('\xF0', 1);

            char[] check = GetCheckSumSymbols();

            string fullText = GetDataForChecksum();

            // Keeps the order start, '\xF0', data, checksum, stop; only the first checksum
            // character is used.
            string encodeString = start + fnc + GetDataToEncode(fullText) + check[0] + stop;
            return encodeString;
        }

        #endregion
    }
}
