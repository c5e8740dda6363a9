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
            // Start and stop use (char)254 and (char)255 because those codes are above the 0 to 99
            // range used by digit pairs. Pair symbols therefore never collide with them in the
            // firstName table.
            this.startSymbol = (char)254;
            this.stopSymbol = (char)255;
            // Only digits are allowed because GetDataToEncode parses each pair with int.Parse.
            this.allowedSymbols = "0123456789";
            // A zero gap puts each pair symbol directly against the next one.
            this.intercharacterGapSize = 0d;
            this.wideToNarrowRatio = 3d;

            // Pair symbols 0 to 99 are keyed by the char whose code equals the pair value, and
            // each carries that same value as its number. Every entry has ten widths, one value
            // per element for the two digits of the pair. Widths are 1 or 2, and a 2 is scaled by
            // wideToNarrowRatio.
            this.firstName[(char)0] = new DomainProvider((char)0, 0, new byte[] { 1, 1, 1, 1, 2, 2, 2, 2, 1, 1 });
            this.firstName[(char)1] = new DomainProvider((char)1, 1, new byte[] { 1, 2, 1, 1, 2, 1, 2, 1, 1, 2 });
            this.firstName[(char)2] = new DomainProvider((char)2, 2, new byte[] { 1, 1, 1, 2, 2, 1, 2, 1, 1, 2 });
            this.firstName[(char)3] = new DomainProvider((char)3, 3, new byte[] { 1, 2, 1, 2, 2, 1, 2, 1, 1, 1 });
            this.firstName[(char)4] = new DomainProvider((char)4, 4, new byte[] { 1, 1, 1, 1, 2, 2, 2, 1, 1, 2 });
            this.firstName[(char)5] = new DomainProvider((char)5, 5, new byte[] { 1, 2, 1, 1, 2, 2, 2, 1, 1, 1 });
            this.firstName[(char)6] = new DomainProvider((char)6, 6, new byte[] { 1, 1, 1, 2, 2, 2, 2, 1, 1, 1 });
            this.firstName[(char)7] = new DomainProvider((char)7, 7, new byte[] { 1, 1, 1, 1, 2, 1, 2, 2, 1, 2 });
            this.firstName[(char)8] = new DomainProvider((char)8, 8, new byte[] { 1, 2, 1, 1, 2, 1, 2, 2, 1, 1 });
            this.firstName[(char)9] = new DomainProvider((char)9, 9, new byte[] { 1, 1, 1, 2, 2, 1, 2, 2, 1, 1 });
            this.firstName[(char)10] = new DomainProvider((char)10, 10, new byte[] { 2, 1, 1, 1, 1, 2, 1, 2, 2, 1 });
            this.firstName[(char)11] = new DomainProvider((char)11, 11, new byte[] { 2, 2, 1, 1, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)12] = new DomainProvider((char)12, 12, new byte[] { 2, 1, 1, 2, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)13] = new DomainProvider((char)13, 13, new byte[] { 2, 2, 1, 2, 1, 1, 1, 1, 2, 1 });
            this.firstName[(char)14] = new DomainProvider((char)14, 14, new byte[] { 2, 1, 1, 1, 1, 2, 1, 1, 2, 2 });
            this.firstName[(char)15] = new DomainProvider((char)15, 15, new byte[] { 2, 2, 1, 1, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)16] = new DomainProvider((char)16, 16, new byte[] { 2, 1, 1, 2, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)17] = new DomainProvider((char)17, 17, new byte[] { 2, 1, 1, 1, 1, 1, 1, 2, 2, 2 });
            this.firstName[(char)18] = new DomainProvider((char)18, 18, new byte[] { 2, 2, 1, 1, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)19] = new DomainProvider((char)19, 19, new byte[] { 2, 1, 1, 2, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)20] = new DomainProvider((char)20, 20, new byte[] { 1, 1, 2, 1, 1, 2, 1, 2, 2, 1 });
            this.firstName[(char)21] = new DomainProvider((char)21, 21, new byte[] { 1, 2, 2, 1, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)22] = new DomainProvider((char)22, 22, new byte[] { 1, 1, 2, 2, 1, 1, 1, 1, 2, 2 });
            this.firstName[(char)23] = new DomainProvider((char)23, 23, new byte[] { 1, 2, 2, 2, 1, 1, 1, 1, 2, 1 });
            this.firstName[(char)24] = new DomainProvider((char)24, 24, new byte[] { 1, 1, 2, 1, 1, 2, 1, 1, 2, 2 });
            this.firstName[(char)25] = new DomainProvider((char)25, 25, new byte[] { 1, 2, 2, 1, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)26] = new DomainProvider((char)26, 26, new byte[] { 1, 1, 2, 2, 1, 2, 1, 1, 2, 1 });
            this.firstName[(char)27] = new DomainProvider((char)27, 27, new byte[] { 1, 1, 2, 1, 1, 1, 1, 2, 2, 2 });
            this.firstName[(char)28] = new DomainProvider((char)28, 28, new byte[] { 1, 2, 2, 1, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)29] = new DomainProvider((char)29, 29, new byte[] { 1, 1, 2, 2, 1, 1, 1, 2, 2, 1 });
            this.firstName[(char)30] = new DomainProvider((char)30, 30, new byte[] { 2, 1, 2, 1, 1, 2, 1, 2, 1, 1 });
            this.firstName[(char)31] = new DomainProvider((char)31, 31, new byte[] { 2, 2, 2, 1, 1, 1, 1, 1, 1, 2 });
            // From 32 upward the keys are written as char literals, but they are still just the
            // chars whose codes are 32 to 99. For example, ' ' is pair 32 and '0' is pair 48. They
            // do not stand for the printed characters themselves.
            this.firstName[' '] = new DomainProvider(' ', 32, new byte[] { 2, 1, 2, 2, 1, 1, 1, 1, 1, 2 });
            this.firstName['!'] = new DomainProvider('!', 33, new byte[] { 2, 2, 2, 2, 1, 1, 1, 1, 1, 1 });
            this.firstName['"'] = new DomainProvider('"', 34, new byte[] { 2, 1, 2, 1, 1, 2, 1, 1, 1, 2 });
            this.firstName['#'] = new DomainProvider('#', 35, new byte[] { 2, 2, 2, 1, 1, 2, 1, 1, 1, 1 });
            this.firstName['$'] = new DomainProvider('$', 36, new byte[] { 2, 1, 2, 2, 1, 2, 1, 1, 1, 1 });
            this.firstName['%'] = new DomainProvider('%', 37, new byte[] { 2, 1, 2, 1, 1, 1, 1, 2, 1, 2 });
            this.firstName['&'] = new DomainProvider('&', 38, new byte[] { 2, 2, 2, 1, 1, 1, 1, 2, 1, 1 });
            this.firstName['\''] = new DomainProvider('\'', 39, new byte[] { 2, 1, 2, 2, 1, 1, 1, 2, 1, 1 });
            this.firstName['('] = new DomainProvider('(', 40, new byte[] { 1, 1, 1, 1, 2, 2, 1, 2, 2, 1 });
            this.firstName[')'] = new DomainProvider(')', 41, new byte[] { 1, 2, 1, 1, 2, 1, 1, 1, 2, 2 });
            this.firstName['*'] = new DomainProvider('*', 42, new byte[] { 1, 1, 1, 2, 2, 1, 1, 1, 2, 2 });
            this.firstName['+'] = new DomainProvider('+', 43, new byte[] { 1, 2, 1, 2, 2, 1, 1, 1, 2, 1 });
            this.firstName[','] = new DomainProvider(',', 44, new byte[] { 1, 1, 1, 1, 2, 2, 1, 1, 2, 2 });
            this.firstName['-'] = new DomainProvider('-', 45, new byte[] { 1, 2, 1, 1, 2, 2, 1, 1, 2, 1 });
            this.firstName['.'] = new DomainProvider('.', 46, new byte[] { 1, 1, 1, 2, 2, 2, 1, 1, 2, 1 });
            this.firstName['/'] = new DomainProvider('/', 47, new byte[] { 1, 1, 1, 1, 2, 1, 1, 2, 2, 2 });
            this.firstName['0'] = new DomainProvider('0', 48, new byte[] { 1, 2, 1, 1, 2, 1, 1, 2, 2, 1 });
            this.firstName['1'] = new DomainProvider('1', 49, new byte[] { 1, 1, 1, 2, 2, 1, 1, 2, 2, 1 });
            this.firstName['2'] = new DomainProvider('2', 50, new byte[] { 2, 1, 1, 1, 2, 2, 1, 2, 1, 1 });
            this.firstName['3'] = new DomainProvider('3', 51, new byte[] { 2, 2, 1, 1, 2, 1, 1, 1, 1, 2 });
            this.firstName['4'] = new DomainProvider('4', 52, new byte[] { 2, 1, 1, 2, 2, 1, 1, 1, 1, 2 });
            this.firstName['5'] = new DomainProvider('5', 53, new byte[] { 2, 2, 1, 2, 2, 1, 1, 1, 1, 1 });
            this.firstName['6'] = new DomainProvider('6', 54, new byte[] { 2, 1, 1, 1, 2, 2, 1, 1, 1, 2 });
            this.firstName['7'] = new DomainProvider('7', 55, new byte[] { 2, 2, 1, 1, 2, 2, 1, 1, 1, 1 });
            this.firstName['8'] = new DomainProvider('8', 56, new byte[] { 2, 1, 1, 2, 2, 2, 1, 1, 1, 1 });
            this.firstName['9'] = new DomainProvider('9', 57, new byte[] { 2, 1, 1, 1, 2, 1, 1, 2, 1, 2 });
            this.firstName[':'] = new DomainProvider(':', 58, new byte[] { 2, 2, 1, 1, 2, 1, 1, 2, 1, 1 });
            this.firstName[';'] = new DomainProvider(';', 59, new byte[] { 2, 1, 1, 2, 2, 1, 1, 2, 1, 1 });
            this.firstName['<'] = new DomainProvider('<', 60, new byte[] { 1, 1, 2, 1, 2, 2, 1, 2, 1, 1 });
            this.firstName['='] = new DomainProvider('=', 61, new byte[] { 1, 2, 2, 1, 2, 1, 1, 1, 1, 2 });
            this.firstName['>'] = new DomainProvider('>', 62, new byte[] { 1, 1, 2, 2, 2, 1, 1, 1, 1, 2 });
            this.firstName['?'] = new DomainProvider('?', 63, new byte[] { 1, 2, 2, 2, 2, 1, 1, 1, 1, 1 });
            this.firstName['@'] = new DomainProvider('@', 64, new byte[] { 1, 1, 2, 1, 2, 2, 1, 1, 1, 2 });
            this.firstName['A'] = new DomainProvider('A', 65, new byte[] { 1, 2, 2, 1, 2, 2, 1, 1, 1, 1 });
            this.firstName['B'] = new DomainProvider('B', 66, new byte[] { 1, 1, 2, 2, 2, 2, 1, 1, 1, 1 });
            this.firstName['C'] = new DomainProvider('C', 67, new byte[] { 1, 1, 2, 1, 2, 1, 1, 2, 1, 2 });
            this.firstName['D'] = new DomainProvider('D', 68, new byte[] { 1, 2, 2, 1, 2, 1, 1, 2, 1, 1 });
            this.firstName['E'] = new DomainProvider('E', 69, new byte[] { 1, 1, 2, 2, 2, 1, 1, 2, 1, 1 });
            this.firstName['F'] = new DomainProvider('F', 70, new byte[] { 1, 1, 1, 1, 1, 2, 2, 2, 2, 1 });
            this.firstName['G'] = new DomainProvider('G', 71, new byte[] { 1, 2, 1, 1, 1, 1, 2, 1, 2, 2 });
            this.firstName['H'] = new DomainProvider('H', 72, new byte[] { 1, 1, 1, 2, 1, 1, 2, 1, 2, 2 });
            this.firstName['I'] = new DomainProvider('I', 73, new byte[] { 1, 2, 1, 2, 1, 1, 2, 1, 2, 1 });
            this.firstName['J'] = new DomainProvider('J', 74, new byte[] { 1, 1, 1, 1, 1, 2, 2, 1, 2, 2 });
            this.firstName['K'] = new DomainProvider('K', 75, new byte[] { 1, 2, 1, 1, 1, 2, 2, 1, 2, 1 });
            this.firstName['L'] = new DomainProvider('L', 76, new byte[] { 1, 1, 1, 2, 1, 2, 2, 1, 2, 1 });
            this.firstName['M'] = new DomainProvider('M', 77, new byte[] { 1, 1, 1, 1, 1, 1, 2, 2, 2, 2 });
            this.firstName['N'] = new DomainProvider('N', 78, new byte[] { 1, 2, 1, 1, 1, 1, 2, 2, 2, 1 });
            this.firstName['O'] = new DomainProvider('O', 79, new byte[] { 1, 1, 1, 2, 1, 1, 2, 2, 2, 1 });
            this.firstName['P'] = new DomainProvider('P', 80, new byte[] { 2, 1, 1, 1, 1, 2, 2, 2, 1, 1 });
            this.firstName['Q'] = new DomainProvider('Q', 81, new byte[] { 2, 2, 1, 1, 1, 1, 2, 1, 1, 2 });
            this.firstName['R'] = new DomainProvider('R', 82, new byte[] { 2, 1, 1, 2, 1, 1, 2, 1, 1, 2 });
            this.firstName['S'] = new DomainProvider('S', 83, new byte[] { 2, 2, 1, 2, 1, 1, 2, 1, 1, 1 });
            this.firstName['T'] = new DomainProvider('T', 84, new byte[] { 2, 1, 1, 1, 1, 2, 2, 1, 1, 2 });
            this.firstName['U'] = new DomainProvider('U', 85, new byte[] { 2, 2, 1, 1, 1, 2, 2, 1, 1, 1 });
            this.firstName['V'] = new DomainProvider('V', 86, new byte[] { 2, 1, 1, 2, 1, 2, 2, 1, 1, 1 });
            this.firstName['W'] = new DomainProvider('W', 87, new byte[] { 2, 1, 1, 1, 1, 1, 2, 2, 1, 2 });
            this.firstName['X'] = new DomainProvider('X', 88, new byte[] { 2, 2, 1, 1, 1, 1, 2, 2, 1, 1 });
            this.firstName['Y'] = new DomainProvider('Y', 89, new byte[] { 2, 1, 1, 2, 1, 1, 2, 2, 1, 1 });
            this.firstName['Z'] = new DomainProvider('Z', 90, new byte[] { 1, 1, 2, 1, 1, 2, 2, 2, 1, 1 });
            this.firstName['['] = new DomainProvider('[', 91, new byte[] { 1, 2, 2, 1, 1, 1, 2, 1, 1, 2 });
            this.firstName['\\'] = new DomainProvider('\\', 92, new byte[] { 1, 1, 2, 2, 1, 1, 2, 1, 1, 2 });
            this.firstName[']'] = new DomainProvider(']', 93, new byte[] { 1, 2, 2, 2, 1, 1, 2, 1, 1, 1 });
            this.firstName['^'] = new DomainProvider('^', 94, new byte[] { 1, 1, 2, 1, 1, 2, 2, 1, 1, 2 });
            this.firstName['_'] = new DomainProvider('_', 95, new byte[] { 1, 2, 2, 1, 1, 2, 2, 1, 1, 1 });
            this.firstName['`'] = new DomainProvider('`', 96, new byte[] { 1, 1, 2, 2, 1, 2, 2, 1, 1, 1 });
            this.firstName['a'] = new DomainProvider('a', 97, new byte[] { 1, 1, 2, 1, 1, 1, 2, 2, 1, 2 });
            this.firstName['b'] = new DomainProvider('b', 98, new byte[] { 1, 2, 2, 1, 1, 1, 2, 2, 1, 1 });
            // The table ends at 'c' (99) because two decimal digits cannot make a pair value above
            // 99.
            this.firstName['c'] = new DomainProvider('c', 99, new byte[] { 1, 1, 2, 2, 1, 1, 2, 2, 1, 1 });

            // The start and stop entries have four and three widths rather than ten, and their
            // number is 0. Any code that assumes ten widths per entry must treat these two keys
            // separately.
            this.firstName[(char)254] = new DomainProvider((char)254, 0, new byte[] { 1, 1, 1, 1 });
            this.firstName[(char)255] = new DomainProvider((char)255, 0, new byte[] { 2, 1, 1 });
        }

        /// <summary>
        /// Gets the barcode's symbols.
        /// </summary>
        /// <returns>The string representing barcode's symbols.</returns>
        protected override string GetBarcodeSymbols()
        {
            // The start and stop symbols are left out when showStartStopCharacters is false or
            // when the symbol is (char)0. They are kept separate from the paired data because they
            // are not digit pairs.
            string start = this.startSymbol == (char)0 || !this.showStartStopCharacters ? "" : new string(this.startSymbol, 1);
            string end = this.stopSymbol == (char)0 || !this.showStartStopCharacters ? "" : new string(this.stopSymbol, 1);

            char[] checkSysbol = null;
            string checkSyblolValue = "";

            // A null result means no check symbols are added, and the encoded data is unchanged.
            checkSysbol = this.GetCheckSumSymbols();
            if (checkSysbol != null)
            {
                for (int i = 0; i < checkSysbol.Length; i++)
                {
                    checkSyblolValue += checkSysbol.ElementAt(i);
                }
            }
            // Check symbols are added to the data before GetDataToEncode, so the even-count
            // padding and the pairing cover the check digits too. If the check symbols were added
            // after encoding, they would not be paired with the data.
            string result = start + this.GetDataToEncode(this.data + checkSyblolValue) + end;

            return result;
        }

        /// <summary>
        /// Turns a digit string into one char per digit pair. The resulting chars are table keys,
        /// not printable text.
        /// </summary>
        protected override string GetDataToEncode(string originalData)
        {
            StringBuilder sb = new StringBuilder();
            string temp = originalData;
            // Padding comes before pairing because every output symbol stands for exactly two
            // digits. An odd count gets one leading "0", so "123" becomes "0123" and the numeric
            // value does not change.
            if ((temp.Length % 2) == 1)
            {
                temp = "0" + temp;
            }
            // Each two-digit slice becomes the char whose code equals its value. For "0123" the
            // slices "01" and "23" give (char)1 and (char)23, and these are the keys of the table
            // built in Initialize. An empty input gives an empty string. A non-digit slice makes
            // int.Parse throw.
            for (int i = 0; i < temp.Length; i = i + 2)
            {
                String x = temp.Substring(i, 2);
                char y = (char)int.Parse(x);
                sb.Append(y);
            }

            return sb.ToString();
        }
    }
}
