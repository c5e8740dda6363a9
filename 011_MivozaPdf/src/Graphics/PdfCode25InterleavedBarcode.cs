/*
 * Builds the symbol string for an interleaved 2-of-5 barcode by packing the digit data into one
 * character per pair of digits and looking each character up in a pattern table. Initialize sets
 * the base-class symbol settings and fills the shared firstName table. The table has keys for char
 * codes 0 through 99, plus start and stop keys at codes 254 and 255. GetBarcodeSymbols appends any
 * checksum characters to the data and packs the combined text through GetDataToEncode. It then
 * wraps the result in start and stop characters when they are shown. A two-digit pair packs to a
 * code from 0 to 99, the same range as the data keys in the table.
 */
using System;
using System.Linq;
using System.Text;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents Code 2 of 5 Interleaved barcode.
    /// </summary>
    public class PdfCode25InterleavedBarcode : PdfCode25Barcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfCode25InterleavedBarcode"/> class.
        /// </summary>
        public PdfCode25InterleavedBarcode()
            : base()
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfCode25InterleavedBarcode"/> class.
        /// </summary>
        /// <param name="data">The barcode data.</param>
        public PdfCode25InterleavedBarcode(string data)
            : base(data)
        {

        }

        /// <summary>
        /// Initializes the common values for the barcode.
        /// </summary>
        protected override void Initialize()
        {
            // Start and stop use char codes 254 and 255, outside the 0 to 99 range that digit
            // pairs pack to, so they cannot collide with data keys; they must match the two table
            // entries added at the end of this method.
            this.startSymbol = (char)254;
            this.stopSymbol = (char)255;
            // Only digits are listed because GetDataToEncode parses the data as two-digit decimal
            // numbers.
            this.allowedSymbols = "0123456789";
            this.intercharacterGapSize = 0d;
            this.wideToNarrowRatio = 3d;

            // Each entry is keyed by the char whose code equals its value argument. The keys run
            // from (char)0 to (char)31, then from ' ' (32) through 'c' (99), so a packed pair such
            // as "65" becomes (char)65 and finds the 'A' entry. The data entries carry ten-element
            // patterns.
            this.firstName[(char)0] = new BarcodeCharacter((char)0, 0, new byte[] { 1, 1, 1, 1, 2, 2, 2, 2, 1, 1 });
            this.firstName[(char)1] = new BarcodeCharacter((char)1, 1, new byte[] { 1, 2, 1, 1, 2, 1, 2, 1, 1, 2 });
            this.firstName[(char)2] = new BarcodeCharacter((char)2, 2, new byte[] { 1, 1, 1, 2, 2, 1, 2, 1, 1, 2 });
            this.firstName[(char)3] = new BarcodeCharacter((char)3, 3, new byte[] { 1, 2, 1, 2, 2, 1, 2, 1, 1, 1 });
            this.firstName[(char)4] = new BarcodeCharacter((char)4, 4, new byte[] { 1, 1, 1, 1, 2, 2, 2, 1, 1, 2 });
            this.firstName[(char)5] = new BarcodeCharacter((char)5, 5, new byte[] { 1, 2, 1, 1, 2, 2, 2, 1, 1, 1 });
            this.firstName[(char)6] = new BarcodeCharacter((char)6, 6, new byte[] { 1, 1, 1, 2, 2, 2, 2, 1, 1, 1 });
            this.firstName[(char)7] = new BarcodeCharacter((char)7, 7, new byte[] { 1, 1, 1, 1, 2, 1, 2, 2, 1, 2 });
            this.firstName[(char)8] = new BarcodeCharacter((char)8, 8, new byte[] { 1, 2, 1, 1, 2, 1, 2, 2, 1, 1 });
            this.firstName[(char)9] = new BarcodeCharacter((char)9, 9, new byte[] { 1, 1, 1, 2, 2, 1, 2, 2, 1, 1 });
            this.firstName[(char)10] = new BarcodeCharacter((char)10, 10, new byte[] { 2, 1, 1, 1, 1, 2, 1, 2, 2, 1 });
            this.firstName[(char)11] = new BarcodeCharacter((char)11, 11, new byte[] { 2, 2, 1, 1, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)12] = new BarcodeCharacter((char)12, 12, new byte[] { 2, 1, 1, 2, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)13] = new BarcodeCharacter((char)13, 13, new byte[] { 2, 2, 1, 2, 1, 1, 1, 1, 2, 1 });
            this.firstName[(char)14] = new BarcodeCharacter((char)14, 14, new byte[] { 2, 1, 1, 1, 1, 2, 1, 1, 2, 2 });
            this.firstName[(char)15] = new BarcodeCharacter((char)15, 15, new byte[] { 2, 2, 1, 1, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)16] = new BarcodeCharacter((char)16, 16, new byte[] { 2, 1, 1, 2, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)17] = new BarcodeCharacter((char)17, 17, new byte[] { 2, 1, 1, 1, 1, 1, 1, 2, 2, 2 });
            this.firstName[(char)18] = new BarcodeCharacter((char)18, 18, new byte[] { 2, 2, 1, 1, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)19] = new BarcodeCharacter((char)19, 19, new byte[] { 2, 1, 1, 2, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)20] = new BarcodeCharacter((char)20, 20, new byte[] { 1, 1, 2, 1, 1, 2, 1, 2, 2, 1 });
            this.firstName[(char)21] = new BarcodeCharacter((char)21, 21, new byte[] { 1, 2, 2, 1, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)22] = new BarcodeCharacter((char)22, 22, new byte[] { 1, 1, 2, 2, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)23] = new BarcodeCharacter((char)23, 23, new byte[] { 1, 2, 2, 2, 1, 1, 1, 1, 2, 1 });
            this.firstName[(char)24] = new BarcodeCharacter((char)24, 24, new byte[] { 1, 1, 2, 1, 1, 2, 1, 1, 2, 2 });
            this.firstName[(char)25] = new BarcodeCharacter((char)25, 25, new byte[] { 1, 2, 2, 1, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)26] = new BarcodeCharacter((char)26, 26, new byte[] { 1, 1, 2, 2, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)27] = new BarcodeCharacter((char)27, 27, new byte[] { 1, 1, 2, 1, 1, 1, 1, 2, 2, 2 });
            this.firstName[(char)28] = new BarcodeCharacter((char)28, 28, new byte[] { 1, 2, 2, 1, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)29] = new BarcodeCharacter((char)29, 29, new byte[] { 1, 1, 2, 2, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)30] = new BarcodeCharacter((char)30, 30, new byte[] { 2, 1, 2, 1, 1, 2, 1, 2, 1, 1 });
            this.firstName[(char)31] = new BarcodeCharacter((char)31, 31, new byte[] { 2, 2, 2, 1, 1, 1, 1, 1, 1, 2 });
            // From here the keys are written as printable characters rather than casts, but they
            // continue the same code sequence, so ' ' is code 32 and holds value 32.
            this.firstName[' '] = new BarcodeCharacter(' ', 32, new byte[] { 2, 1, 2, 2, 1, 1, 1, 1, 1, 2 });
            this.firstName['!'] = new BarcodeCharacter('!', 33, new byte[] { 2, 2, 2, 2, 1, 1, 1, 1, 1, 1 });
            this.firstName['"'] = new BarcodeCharacter('"', 34, new byte[] { 2, 1, 2, 1, 1, 2, 1, 1, 1, 2 });
            this.firstName['#'] = new BarcodeCharacter('#', 35, new byte[] { 2, 2, 2, 1, 1, 2, 1, 1, 1, 1 });
            this.firstName['$'] = new BarcodeCharacter('$', 36, new byte[] { 2, 1, 2, 2, 1, 2, 1, 1, 1, 1 });
            this.firstName['%'] = new BarcodeCharacter('%', 37, new byte[] { 2, 1, 2, 1, 1, 1, 1, 2, 1, 2 });
            this.firstName['&'] = new BarcodeCharacter('&', 38, new byte[] { 2, 2, 2, 1, 1, 1, 1, 2, 1, 1 });
            this.firstName['\''] = new BarcodeCharacter('\'', 39, new byte[] { 2, 1, 2, 2, 1, 1, 1, 2, 1, 1 });
            this.firstName['('] = new BarcodeCharacter('(', 40, new byte[] { 1, 1, 1, 1, 2, 2, 1, 2, 2, 1 });
            this.firstName[')'] = new BarcodeCharacter(')', 41, new byte[] { 1, 2, 1, 1, 2, 1, 1, 1, 2, 2 });
            this.firstName['*'] = new BarcodeCharacter('*', 42, new byte[] { 1, 1, 1, 2, 2, 1, 1, 1, 2, 2 });
            this.firstName['+'] = new BarcodeCharacter('+', 43, new byte[] { 1, 2, 1, 2, 2, 1, 1, 1, 2, 1 });
            this.firstName[','] = new BarcodeCharacter(',', 44, new byte[] { 1, 1, 1, 1, 2, 2, 1, 1, 2, 2 });
            this.firstName['-'] = new BarcodeCharacter('-', 45, new byte[] { 1, 2, 1, 1, 2, 2, 1, 1, 2, 1 });
            this.firstName['.'] = new BarcodeCharacter('.', 46, new byte[] { 1, 1, 1, 2, 2, 2, 1, 1, 2, 1 });
            this.firstName['/'] = new BarcodeCharacter('/', 47, new byte[] { 1, 1, 1, 1, 2, 1, 1, 2, 2, 2 });
            // The '0' to '9' keys here are codes 48 to 57, reached by packed pairs "48" to "57",
            // not by the digit characters of the raw data, which never reach the table directly.
            this.firstName['0'] = new BarcodeCharacter('0', 48, new byte[] { 1, 2, 1, 1, 2, 1, 1, 2, 2, 1 });
            this.firstName['1'] = new BarcodeCharacter('1', 49, new byte[] { 1, 1, 1, 2, 2, 1, 1, 2, 2, 1 });
            this.firstName['2'] = new BarcodeCharacter('2', 50, new byte[] { 2, 1, 1, 1, 2, 2, 1, 2, 1, 1 });
            this.firstName['3'] = new BarcodeCharacter('3', 51, new byte[] { 2, 2, 1, 1, 2, 1, 1, 1, 1, 2 });
            this.firstName['4'] = new BarcodeCharacter('4', 52, new byte[] { 2, 1, 1, 2, 2, 1, 1, 1, 1, 2 });
            this.firstName['5'] = new BarcodeCharacter('5', 53, new byte[] { 2, 2, 1, 2, 2, 1, 1, 1, 1, 1 });
            this.firstName['6'] = new BarcodeCharacter('6', 54, new byte[] { 2, 1, 1, 1, 2, 2, 1, 1, 1, 2 });
            this.firstName['7'] = new BarcodeCharacter('7', 55, new byte[] { 2, 2, 1, 1, 2, 2, 1, 1, 1, 1 });
            this.firstName['8'] = new BarcodeCharacter('8', 56, new byte[] { 2, 1, 1, 2, 2, 2, 1, 1, 1, 1 });
            this.firstName['9'] = new BarcodeCharacter('9', 57, new byte[] { 2, 1, 1, 1, 2, 1, 1, 2, 1, 2 });
            this.firstName[':'] = new BarcodeCharacter(':', 58, new byte[] { 2, 2, 1, 1, 2, 1, 1, 2, 1, 1 });
            this.firstName[';'] = new BarcodeCharacter(';', 59, new byte[] { 2, 1, 1, 2, 2, 1, 1, 2, 1, 1 });
            this.firstName['<'] = new BarcodeCharacter('<', 60, new byte[] { 1, 1, 2, 1, 2, 2, 1, 2, 1, 1 });
            this.firstName['='] = new BarcodeCharacter('=', 61, new byte[] { 1, 2, 2, 1, 2, 1, 1, 1, 1, 2 });
            this.firstName['>'] = new BarcodeCharacter('>', 62, new byte[] { 1, 1, 2, 2, 2, 1, 1, 1, 1, 2 });
            this.firstName['?'] = new BarcodeCharacter('?', 63, new byte[] { 1, 2, 2, 2, 2, 1, 1, 1, 1, 1 });
            this.firstName['@'] = new BarcodeCharacter('@', 64, new byte[] { 1, 1, 2, 1, 2, 2, 1, 1, 1, 2 });
            this.firstName['A'] = new BarcodeCharacter('A', 65, new byte[] { 1, 2, 2, 1, 2, 2, 1, 1, 1, 1 });
            this.firstName['B'] = new BarcodeCharacter('B', 66, new byte[] { 1, 1, 2, 2, 2, 2, 1, 1, 1, 1 });
            this.firstName['C'] = new BarcodeCharacter('C', 67, new byte[] { 1, 1, 2, 1, 2, 1, 1, 2, 1, 2 });
            this.firstName['D'] = new BarcodeCharacter('D', 68, new byte[] { 1, 2, 2, 1, 2, 1, 1, 2, 1, 1 });
            this.firstName['E'] = new BarcodeCharacter('E', 69, new byte[] { 1, 1, 2, 2, 2, 1, 1, 2, 1, 1 });
            this.firstName['F'] = new BarcodeCharacter('F', 70, new byte[] { 1, 1, 1, 1, 1, 2, 2, 2, 2, 1 });
            this.firstName['G'] = new BarcodeCharacter('G', 71, new byte[] { 1, 2, 1, 1, 1, 1, 2, 1, 2, 2 });
            this.firstName['H'] = new BarcodeCharacter('H', 72, new byte[] { 1, 1, 1, 2, 1, 1, 2, 1, 2, 2 });
            this.firstName['I'] = new BarcodeCharacter('I', 73, new byte[] { 1, 2, 1, 2, 1, 1, 2, 1, 2, 1 });
            this.firstName['J'] = new BarcodeCharacter('J', 74, new byte[] { 1, 1, 1, 1, 1, 2, 2, 1, 2, 2 });
            this.firstName['K'] = new BarcodeCharacter('K', 75, new byte[] { 1, 2, 1, 1, 1, 2, 2, 1, 2, 1 });
            this.firstName['L'] = new BarcodeCharacter('L', 76, new byte[] { 1, 1, 1, 2, 1, 2, 2, 1, 2, 1 });
            this.firstName['M'] = new BarcodeCharacter('M', 77, new byte[] { 1, 1, 1, 1, 1, 1, 2, 2, 2, 2 });
            this.firstName['N'] = new BarcodeCharacter('N', 78, new byte[] { 1, 2, 1, 1, 1, 1, 2, 2, 2, 1 });
            this.firstName['O'] = new BarcodeCharacter('O', 79, new byte[] { 1, 1, 1, 2, 1, 1, 2, 2, 2, 1 });
            this.firstName['P'] = new BarcodeCharacter('P', 80, new byte[] { 2, 1, 1, 1, 1, 2, 2, 2, 1, 1 });
            this.firstName['Q'] = new BarcodeCharacter('Q', 81, new byte[] { 2, 2, 1, 1, 1, 1, 2, 1, 1, 2 });
            this.firstName['R'] = new BarcodeCharacter('R', 82, new byte[] { 2, 1, 1, 2, 1, 1, 2, 1, 1, 2 });
            this.firstName['S'] = new BarcodeCharacter('S', 83, new byte[] { 2, 2, 1, 2, 1, 1, 2, 1, 1, 1 });
            this.firstName['T'] = new BarcodeCharacter('T', 84, new byte[] { 2, 1, 1, 1, 1, 2, 2, 1, 1, 2 });
            this.firstName['U'] = new BarcodeCharacter('U', 85, new byte[] { 2, 2, 1, 1, 1, 2, 2, 1, 1, 1 });
            this.firstName['V'] = new BarcodeCharacter('V', 86, new byte[] { 2, 1, 1, 2, 1, 2, 2, 1, 1, 1 });
            this.firstName['W'] = new BarcodeCharacter('W', 87, new byte[] { 2, 1, 1, 1, 1, 1, 2, 2, 1, 2 });
            this.firstName['X'] = new BarcodeCharacter('X', 88, new byte[] { 2, 2, 1, 1, 1, 1, 2, 2, 1, 1 });
            this.firstName['Y'] = new BarcodeCharacter('Y', 89, new byte[] { 2, 1, 1, 2, 1, 1, 2, 2, 1, 1 });
            this.firstName['Z'] = new BarcodeCharacter('Z', 90, new byte[] { 1, 1, 2, 1, 1, 2, 2, 2, 1, 1 });
            this.firstName['['] = new BarcodeCharacter('[', 91, new byte[] { 1, 2, 2, 1, 1, 1, 2, 1, 1, 2 });
            this.firstName['\\'] = new BarcodeCharacter('\\', 92, new byte[] { 1, 1, 2, 2, 1, 1, 2, 1, 1, 2 });
            this.firstName[']'] = new BarcodeCharacter(']', 93, new byte[] { 1, 2, 2, 2, 1, 1, 2, 1, 1, 1 });
            this.firstName['^'] = new BarcodeCharacter('^', 94, new byte[] { 1, 1, 2, 1, 1, 2, 2, 1, 1, 2 });
            this.firstName['_'] = new BarcodeCharacter('_', 95, new byte[] { 1, 2, 2, 1, 1, 2, 2, 1, 1, 1 });
            this.firstName['`'] = new BarcodeCharacter('`', 96, new byte[] { 1, 1, 2, 2, 1, 2, 2, 1, 1, 1 });
            this.firstName['a'] = new BarcodeCharacter('a', 97, new byte[] { 1, 1, 2, 1, 1, 1, 2, 2, 1, 2 });
            this.firstName['b'] = new BarcodeCharacter('b', 98, new byte[] { 1, 2, 2, 1, 1, 1, 2, 2, 1, 1 });
            this.firstName['c'] = new BarcodeCharacter('c', 99, new byte[] { 1, 1, 2, 2, 1, 1, 2, 2, 1, 1 });

            // The start and stop entries have value 0 and shorter patterns (four and three
            // elements), so they differ from the data entries. Their keys must stay equal to
            // startSymbol and stopSymbol.
            this.firstName[(char)254] = new BarcodeCharacter((char)254, 0, new byte[] { 1, 1, 1, 1 });
            this.firstName[(char)255] = new BarcodeCharacter((char)255, 0, new byte[] { 2, 1, 1 });
        }

        /// <summary>
        /// Gets the barcode's symbols.
        /// </summary>
        /// <returns>The string representing barcode's symbols.</returns>
        protected override string GetBarcodeSymbols()
        {
            // Each marker becomes an empty string when its symbol is (char)0 or when
            // showStartStopCharacters is false. Otherwise it becomes a one-character string of
            // that symbol.
            string start = this.startSymbol == (char)0 || !this.showStartStopCharacters ? "" : new string(this.startSymbol, 1);
            string end = this.stopSymbol == (char)0 || !this.showStartStopCharacters ? "" : new string(this.stopSymbol, 1);

            // Checksum characters are collected into a string so they can be packed together with
            // the data rather than on their own.
            char[] checkSysbol = null;
            string checkSyblolValue = "";

            // A null result means there are no check characters and checkSyblolValue stays empty.
            // Otherwise the characters are appended in array order.
            checkSysbol = this.GetCheckSumSymbols();
            if (checkSysbol != null)
            {
                for (int i = 0; i < checkSysbol.Length; i++)
                {
                    checkSyblolValue += checkSysbol.ElementAt(i);
                }
            }
            // The check characters are appended before packing, so the odd-length padding covers
            // data and checksum together. For example, data "12" with check character '5' gives
            // "125", which is padded to "0125" and packs to (char)1 and (char)25. A null data
            // value concatenates as empty, so GetDataToEncode always receives a non-null string.
            string result = start + this.GetDataToEncode(this.data + checkSyblolValue) + end;

            return result;
        }

        /// <summary>
        /// Packs decimal digits two at a time into characters whose codes equal the two-digit
        /// number. For example, "1234" becomes (char)12 followed by (char)34, which is '"'. The
        /// output is half the length of the padded input and is used as keys into the firstName
        /// table.
        /// </summary>
        protected override string GetDataToEncode(string originalData)
        {
            StringBuilder sb = new StringBuilder();
            // The parameter is left untouched and any padding is applied to this copy.
            string temp = originalData;
            // An odd length is padded with a leading zero so that the last pair is complete and
            // the number's value is unchanged. For example, "123" becomes "0123" and packs to
            // (char)1 and (char)23. An empty input skips the loop and yields an empty string.
            if ((temp.Length % 2) == 1)
            {
                temp = "0" + temp;
            }
            // The loop steps by two over an even length, so Substring never reads past the end.
            for (int i = 0; i < temp.Length; i = i + 2)
            {
                String x = temp.Substring(i, 2);
                // int.Parse throws FormatException for a pair that is not numeric. Nothing here
                // checks the input against allowedSymbols, so non-digit data fails at this point.
                char y = (char)int.Parse(x);
                sb.Append(y);
            }

            return sb.ToString();
        }
    }
}
