/*
 * Turns eight decimal digits into a six-symbol barcode on top of the inherited barcode class.
 * Initialize fills the symbol table and limits input to digits. GetBarcodeSymbols gets one check
 * digit from GetCheckSumSymbols, appends it to the data, and passes the nine digits to
 * GetDataToEncode, which rewrites them as a base-32 number over base32Symbols. Start and stop
 * symbols then wrap the result, and the printed text is the base text with an "A" in front.
 */
using System.Text;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a Code 32 barcode.
    /// </summary>
    public class PdfCode32Barcode : PdfCode39Barcode
    {
#region Fields
        /// <summary>
        /// Each character's position is its base-32 digit value, and these positions match the
        /// values the Initialize table gives the same characters, so B is 10 and Z is 31.
        /// </summary>
        string base32Symbols = "0123456789BCDFGHJKLMNPQRSTUVWXYZ";
        #endregion

#region Constructors
        /// <summary>
        /// Intializes new instance of the PdfCode32Barcode class.
        /// </summary>
        public PdfCode32Barcode()
        {
        }

        /// <summary>
        /// Intializes new instance of the PdfCode32Barcode class with specified data.
        /// <param name="data">data to encode.</param>
        /// </summary>
        public PdfCode32Barcode ( string data )
        {
            Data = data;
        }
#endregion

#region Methods
        /// <summary>
        /// Initializes barcode.
        /// </summary>
        protected override void Initialize()
        {
            startSymbol = '*';
            stopSymbol = '*';
            wideToNarrowRatio = 3;
            // Input is limited to decimal digits, while the table below also covers letters that
            // appear only after the base-32 conversion.
            allowedSymbols = "0123456789";
            requiredLength = new int[] { 8 };
            showCheckSum = true;

            // Each entry keys a symbol to its base-32 value and pattern; the '*' start and stop
            // symbol reuses value 0.
            firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 1, 1, 1, 3, 3, 1, 3, 1, 1 });
            firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 3, 1, 1, 3, 1, 1, 1, 1, 3 });
            firstName['2'] = new BarcodeCharacter('2', 2, new byte[] { 1, 1, 3, 3, 1, 1, 1, 1, 3 });
            firstName['3'] = new BarcodeCharacter('3', 3, new byte[] { 3, 1, 3, 3, 1, 1, 1, 1, 1 });
            firstName['4'] = new BarcodeCharacter('4', 4, new byte[] { 1, 1, 1, 3, 3, 1, 1, 1, 3 });
            firstName['5'] = new BarcodeCharacter('5', 5, new byte[] { 3, 1, 1, 3, 3, 1, 1, 1, 1 });
            firstName['6'] = new BarcodeCharacter('6', 6, new byte[] { 1, 1, 3, 3, 3, 1, 1, 1, 1 });
            firstName['7'] = new BarcodeCharacter('7', 7, new byte[] { 1, 1, 1, 3, 1, 1, 3, 1, 3 });
            firstName['8'] = new BarcodeCharacter('8', 8, new byte[] { 3, 1, 1, 3, 1, 1, 3, 1, 1 });
            firstName['9'] = new BarcodeCharacter('9', 9, new byte[] { 1, 1, 3, 3, 1, 1, 3, 1, 1 });
            firstName['B'] = new BarcodeCharacter('B', 10, new byte[] { 1, 1, 3, 1, 1, 3, 1, 1, 3 });
            firstName['C'] = new BarcodeCharacter('C', 11, new byte[] { 3, 1, 3, 1, 1, 3, 1, 1, 1 });
            firstName['D'] = new BarcodeCharacter('D', 12, new byte[] { 1, 1, 1, 1, 3, 3, 1, 1, 3 });
            firstName['F'] = new BarcodeCharacter('F', 13, new byte[] { 1, 1, 3, 1, 3, 3, 1, 1, 1 });
            firstName['G'] = new BarcodeCharacter('G', 14, new byte[] { 1, 1, 1, 1, 1, 3, 3, 1, 3 });
            firstName['H'] = new BarcodeCharacter('H', 15, new byte[] { 3, 1, 1, 1, 1, 3, 3, 1, 1 });
            firstName['J'] = new BarcodeCharacter('J', 16, new byte[] { 1, 1, 1, 1, 3, 3, 3, 1, 1 });
            firstName['K'] = new BarcodeCharacter('K', 17, new byte[] { 3, 1, 1, 1, 1, 1, 1, 3, 3 });
            firstName['L'] = new BarcodeCharacter('L', 18, new byte[] { 1, 1, 3, 1, 1, 1, 1, 3, 3 });
            firstName['M'] = new BarcodeCharacter('M', 19, new byte[] { 3, 1, 3, 1, 1, 1, 1, 3, 1 });
            firstName['N'] = new BarcodeCharacter('N', 20, new byte[] { 1, 1, 1, 1, 3, 1, 1, 3, 3 });
            firstName['P'] = new BarcodeCharacter('P', 21, new byte[] { 1, 1, 3, 1, 3, 1, 1, 3, 1 });
            firstName['Q'] = new BarcodeCharacter('Q', 22, new byte[] { 1, 1, 1, 1, 1, 1, 3, 3, 3 });
            firstName['R'] = new BarcodeCharacter('R', 23, new byte[] { 3, 1, 1, 1, 1, 1, 3, 3, 1 });
            firstName['S'] = new BarcodeCharacter('S', 24, new byte[] { 1, 1, 3, 1, 1, 1, 3, 3, 1 });
            firstName['T'] = new BarcodeCharacter('T', 25, new byte[] { 1, 1, 1, 1, 3, 1, 3, 3, 1 });
            firstName['U'] = new BarcodeCharacter('U', 26, new byte[] { 3, 3, 1, 1, 1, 1, 1, 1, 3 });
            firstName['V'] = new BarcodeCharacter('V', 27, new byte[] { 1, 3, 3, 1, 1, 1, 1, 1, 3 });
            firstName['W'] = new BarcodeCharacter('W', 28, new byte[] { 3, 3, 3, 1, 1, 1, 1, 1, 1 });
            firstName['X'] = new BarcodeCharacter('X', 29, new byte[] { 1, 3, 1, 1, 3, 1, 1, 1, 3 });
            firstName['Y'] = new BarcodeCharacter('Y', 30, new byte[] { 3, 3, 1, 1, 3, 1, 1, 1, 1 });
            firstName['Z'] = new BarcodeCharacter('Z', 31, new byte[] { 1, 3, 3, 1, 3, 1, 1, 1, 1 });
            firstName['*'] = new BarcodeCharacter('*', 0,  new byte[] { 1, 3, 1, 1, 3, 1, 3, 1, 1 });
        }

        protected internal override char[] GetCheckSumSymbols()
        {
            // Reads exactly the first eight characters, so data must hold at least eight digits;
            // requiredLength is set to 8 for this.
            var odd1 = data[0] - '0';
            var even1 = (data[1] - '0') * 2;

            var odd2 = data[2] - '0';
            var even2 = (data[3] - '0') * 2;

            var odd3 = data[4] - '0';
            var even3 = (data[5] - '0') * 2;

            var odd4 = data[6] - '0';
            var even4 = (data[7] - '0') * 2;

            // Each doubled digit is reduced to its digit sum (tens plus units); for 12345678 the
            // doubled digits 4, 8, 12, 16 give 2 + 20 = 22.
            var ints = (even1 / 10 + even2 / 10 + even3 / 10 + even4 / 10) + (even1 % 10 + even2 % 10 + even3 % 10 + even4 % 10);
            var intx = (odd1 + odd2 + odd3 + odd4);

            // Continuing the example, the undoubled digits 1, 3, 5, 7 sum to 16, and (22 + 16) %
            // 10 yields check digit 8.
            var sum = (ints + intx) % 10;
            return new char[] { (char)(sum + '0') };
        }

        protected override string GetBarcodeSymbols()
        {
            // Start and stop symbols are left out when unset (char.MinValue) or when
            // showStartStopCharacters is false.
            string start = startSymbol == char.MinValue || !showStartStopCharacters ? "" : startSymbol.ToString(),
                end = stopSymbol == char.MinValue || !showStartStopCharacters ? "" : stopSymbol.ToString();

            char[] charArr = null;
            string checksum = "";

            // A null result means no check digit is appended.
            if ((charArr = GetCheckSumSymbols()) != null)
            {
                for (int i = 0; i < charArr.Length; i++)
                    checksum += charArr[i];
            }
            // Only the data and check digit go through the base-32 conversion; start and stop are
            // added afterwards as they are. For 12345678 the converted number is 123456788.
            var barcodeString = start + GetDataToEncode(data + checksum) + end;
            return barcodeString;
        }

        protected override string GetDataToEncode(string originalData)
        {
            var sb = new StringBuilder();
            // With eight data digits plus the check digit the value is at most 999999999, which
            // fits in an int and is below 32^6 = 1073741824, so six base-32 symbols always
            // suffice.
            int originalInt = int.Parse(originalData);

            while (originalInt != 0)
            {
                // Digits come out least significant first, so each is inserted at the front; 100
                // gives remainder 4, then 3, producing "34" before padding.
                int remainder = originalInt % 32;
                originalInt /= 32;
                sb.Insert(0, base32Symbols[remainder]);
            }

            // The symbol always holds six base-32 characters, so shorter values get leading
            // zeros. An input of 0 skips the loop and yields "000000".
            return sb.ToString().PadLeft(6, '0');
        }

        protected override string GetBarcodeText()
        {
            // The readable text is whatever the base class produces, with "A" put in front.
            return "A" + base.GetBarcodeText();
        }
        #endregion
    }
}
