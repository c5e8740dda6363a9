/*
 * Sets up a Code 128 barcode for the B character set. It picks the start symbol, lists the
 * characters accepted as data, and fills the base class's per-character table with each symbol's
 * code value and its bar and space widths. Initialize overrides the base setup and runs that setup
 * first. The constructors only set the mixed-barcode flag to false. GetDataToEncode does no
 * mapping, so data reaches the table unchanged and control symbols must already appear in the
 * string as the marker characters defined here.
 */
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Code 128 B barcode.
    /// </summary>
    public class PdfCode128BBarcode : PdfCode128Barcode
    {
        /// <summary>
        /// Marker character for the shift symbol. In the table below it maps to code value 98, and
        /// it is one of the five non-ASCII markers listed in allowedSymbols.
        /// </summary>
        internal const char Shift = 'ô';
        /// <summary>
        /// Marker for switching to code set C. It maps to code value 99 in the table but is not
        /// listed in allowedSymbols.
        /// </summary>
        internal const char CodeC = 'ü';
        /// <summary>
        /// Marker for switching to code set A. It maps to code value 101 and, like CodeC, is not
        /// listed in allowedSymbols.
        /// </summary>
        internal const char CodeA = 'ú';

        /// <summary>
        /// Constructor
        /// </summary>
        public PdfCode128BBarcode()
        {
            // Both constructors clear the mixed-barcode flag; this one leaves the data unset.
            isMixedBarcode = false;
        }

        /// <summary>
        /// Code128 B barcode with data.
        /// </summary>
        /// <param name="data">Barcode data.</param>
        public PdfCode128BBarcode(string data) : base(data)
        {
            // The base constructor runs with the data before this body, so the flag is set to
            // false only after base construction has finished.
            isMixedBarcode = false;
        }

        /// <summary>
        /// Initializes barcode data.
        /// </summary>
        protected override void Initialize()
        {
            // Runs the base setup first, so the start symbol, allowed set and table entries
            // assigned below are set after it.
            base.Initialize();
            // 'ý' is the table key whose entry carries code value 104, so that symbol's pattern is
            // the one used to start the barcode.
            startSymbol = 'ý';
            // Accepted input is the 96 characters from space (32) to DEL (127) in ASCII order,
            // followed by the five markers ð, ñ, ò, ó and ô. The keys ü, ú, ý and ÿ have table
            // entries but are left out of this list.
            allowedSymbols = " !\"#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\\]^_`abcdefghijklmnopqrstuvwxyz{|}~\u007Fðñòóô";
            // Each entry pairs a key character with its code value and six bar/space widths in
            // modules that add up to 11; for space, 2+1+2+2+2+2 = 11. For the printable range the
            // value is the ASCII code minus 32.
            this.firstName[' '] = new BarcodeCharacter(' ', 0, new byte[] { 2, 1, 2, 2, 2, 2 });
            this.firstName['!'] = new BarcodeCharacter('!', 1, new byte[] { 2, 2, 2, 1, 2, 2 });
            this.firstName['\"'] = new BarcodeCharacter('\"', 2, new byte[] { 2, 2, 2, 2, 2, 1 });
            this.firstName['#'] = new BarcodeCharacter('#', 3, new byte[] { 1, 2, 1, 2, 2, 3 });
            this.firstName['$'] = new BarcodeCharacter('$', 4, new byte[] { 1, 2, 1, 3, 2, 2 });
            this.firstName['%'] = new BarcodeCharacter('%', 5, new byte[] { 1, 3, 1, 2, 2, 2 });
            this.firstName['&'] = new BarcodeCharacter('&', 6, new byte[] { 1, 2, 2, 2, 1, 3 });
            this.firstName['\''] = new BarcodeCharacter('\'', 7, new byte[] { 1, 2, 2, 3, 1, 2 });
            this.firstName['('] = new BarcodeCharacter('(', 8, new byte[] { 1, 3, 2, 2, 1, 2 });
            this.firstName[')'] = new BarcodeCharacter(')', 9, new byte[] { 2, 2, 1, 2, 1, 3 });
            this.firstName['*'] = new BarcodeCharacter('*', 10, new byte[] { 2, 2, 1, 3, 1, 2 });
            this.firstName['+'] = new BarcodeCharacter('+', 11, new byte[] { 2, 3, 1, 2, 1, 2 });
            this.firstName[','] = new BarcodeCharacter(',', 12, new byte[] { 1, 1, 2, 2, 3, 2 });
            this.firstName['-'] = new BarcodeCharacter('-', 13, new byte[] { 1, 2, 2, 1, 3, 2 });
            this.firstName['.'] = new BarcodeCharacter('.', 14, new byte[] { 1, 2, 2, 2, 3, 1 });
            this.firstName['/'] = new BarcodeCharacter('/', 15, new byte[] { 1, 1, 3, 2, 2, 2 });
            // Digits '0' to '9' take values 16 to 25, one more per digit, so a digit's value is 16
            // plus the digit.
            this.firstName['0'] = new BarcodeCharacter('0', 16, new byte[] { 1, 2, 3, 1, 2, 2 });
            this.firstName['1'] = new BarcodeCharacter('1', 17, new byte[] { 1, 2, 3, 2, 2, 1 });
            this.firstName['2'] = new BarcodeCharacter('2', 18, new byte[] { 2, 2, 3, 2, 1, 1 });
            this.firstName['3'] = new BarcodeCharacter('3', 19, new byte[] { 2, 2, 1, 1, 3, 2 });
            this.firstName['4'] = new BarcodeCharacter('4', 20, new byte[] { 2, 2, 1, 2, 3, 1 });
            this.firstName['5'] = new BarcodeCharacter('5', 21, new byte[] { 2, 1, 3, 2, 1, 2 });
            this.firstName['6'] = new BarcodeCharacter('6', 22, new byte[] { 2, 2, 3, 1, 1, 2 });
            this.firstName['7'] = new BarcodeCharacter('7', 23, new byte[] { 3, 1, 2, 1, 3, 1 });
            this.firstName['8'] = new BarcodeCharacter('8', 24, new byte[] { 3, 1, 1, 2, 2, 2 });
            this.firstName['9'] = new BarcodeCharacter('9', 25, new byte[] { 3, 2, 1, 1, 2, 2 });
            this.firstName[':'] = new BarcodeCharacter(':', 26, new byte[] { 3, 2, 1, 2, 2, 1 });
            this.firstName[';'] = new BarcodeCharacter(';', 27, new byte[] { 3, 1, 2, 2, 1, 2 });
            this.firstName['<'] = new BarcodeCharacter('<', 28, new byte[] { 3, 2, 2, 1, 1, 2 });
            this.firstName['='] = new BarcodeCharacter('=', 29, new byte[] { 3, 2, 2, 2, 1, 1 });
            this.firstName['>'] = new BarcodeCharacter('>', 30, new byte[] { 2, 1, 2, 1, 2, 3 });
            this.firstName['?'] = new BarcodeCharacter('?', 31, new byte[] { 2, 1, 2, 3, 2, 1 });
            this.firstName['@'] = new BarcodeCharacter('@', 32, new byte[] { 2, 3, 2, 1, 2, 1 });
            // Worked example: 'A' is ASCII 65, so its value is 65 − 32 = 33, and its widths give
            // 1+1+1+3+2+3 = 11.
            this.firstName['A'] = new BarcodeCharacter('A', 33, new byte[] { 1, 1, 1, 3, 2, 3 });
            this.firstName['B'] = new BarcodeCharacter('B', 34, new byte[] { 1, 3, 1, 1, 2, 3 });
            this.firstName['C'] = new BarcodeCharacter('C', 35, new byte[] { 1, 3, 1, 3, 2, 1 });
            this.firstName['D'] = new BarcodeCharacter('D', 36, new byte[] { 1, 1, 2, 3, 1, 3 });
            this.firstName['E'] = new BarcodeCharacter('E', 37, new byte[] { 1, 3, 2, 1, 1, 3 });
            this.firstName['F'] = new BarcodeCharacter('F', 38, new byte[] { 1, 3, 2, 3, 1, 1 });
            this.firstName['G'] = new BarcodeCharacter('G', 39, new byte[] { 2, 1, 1, 3, 1, 3 });
            this.firstName['H'] = new BarcodeCharacter('H', 40, new byte[] { 2, 3, 1, 1, 1, 3 });
            this.firstName['I'] = new BarcodeCharacter('I', 41, new byte[] { 2, 3, 1, 3, 1, 1 });
            this.firstName['J'] = new BarcodeCharacter('J', 42, new byte[] { 1, 1, 2, 1, 3, 3 });
            this.firstName['K'] = new BarcodeCharacter('K', 43, new byte[] { 1, 1, 2, 3, 3, 1 });
            this.firstName['L'] = new BarcodeCharacter('L', 44, new byte[] { 1, 3, 2, 1, 3, 1 });
            this.firstName['M'] = new BarcodeCharacter('M', 45, new byte[] { 1, 1, 3, 1, 2, 3 });
            this.firstName['N'] = new BarcodeCharacter('N', 46, new byte[] { 1, 1, 3, 3, 2, 1 });
            this.firstName['O'] = new BarcodeCharacter('O', 47, new byte[] { 1, 3, 3, 1, 2, 1 });
            this.firstName['P'] = new BarcodeCharacter('P', 48, new byte[] { 3, 1, 3, 1, 2, 1 });
            this.firstName['Q'] = new BarcodeCharacter('Q', 49, new byte[] { 2, 1, 1, 3, 3, 1 });
            this.firstName['R'] = new BarcodeCharacter('R', 50, new byte[] { 2, 3, 1, 1, 3, 1 });
            this.firstName['S'] = new BarcodeCharacter('S', 51, new byte[] { 2, 1, 3, 1, 1, 3 });
            this.firstName['T'] = new BarcodeCharacter('T', 52, new byte[] { 2, 1, 3, 3, 1, 1 });
            this.firstName['U'] = new BarcodeCharacter('U', 53, new byte[] { 2, 1, 3, 1, 3, 1 });
            this.firstName['V'] = new BarcodeCharacter('V', 54, new byte[] { 3, 1, 1, 1, 2, 3 });
            this.firstName['W'] = new BarcodeCharacter('W', 55, new byte[] { 3, 1, 1, 3, 2, 1 });
            this.firstName['X'] = new BarcodeCharacter('X', 56, new byte[] { 3, 3, 1, 1, 2, 1 });
            this.firstName['Y'] = new BarcodeCharacter('Y', 57, new byte[] { 3, 1, 2, 1, 1, 3 });
            this.firstName['Z'] = new BarcodeCharacter('Z', 58, new byte[] { 3, 1, 2, 3, 1, 1 });
            this.firstName['['] = new BarcodeCharacter('[', 59, new byte[] { 3, 3, 2, 1, 1, 1 });
            // Widths range from 1 to 4 modules, and backslash is the first entry in key order to
            // use a 4-wide element; the sum still comes to 3+1+4+1+1+1 = 11.
            this.firstName['\\'] = new BarcodeCharacter('\\', 60, new byte[] { 3, 1, 4, 1, 1, 1 });
            this.firstName[']'] = new BarcodeCharacter(']', 61, new byte[] { 2, 2, 1, 4, 1, 1 });
            this.firstName['^'] = new BarcodeCharacter('^', 62, new byte[] { 4, 3, 1, 1, 1, 1 });
            this.firstName['_'] = new BarcodeCharacter('_', 63, new byte[] { 1, 1, 1, 2, 2, 4 });
            this.firstName['`'] = new BarcodeCharacter('`', 64, new byte[] { 1, 1, 1, 4, 2, 2 });
            this.firstName['a'] = new BarcodeCharacter('a', 65, new byte[] { 1, 2, 1, 1, 2, 4 });
            this.firstName['b'] = new BarcodeCharacter('b', 66, new byte[] { 1, 2, 1, 4, 2, 1 });
            this.firstName['c'] = new BarcodeCharacter('c', 67, new byte[] { 1, 4, 1, 1, 2, 2 });
            this.firstName['d'] = new BarcodeCharacter('d', 68, new byte[] { 1, 4, 1, 2, 2, 1 });
            this.firstName['e'] = new BarcodeCharacter('e', 69, new byte[] { 1, 1, 2, 2, 1, 4 });
            this.firstName['f'] = new BarcodeCharacter('f', 70, new byte[] { 1, 1, 2, 4, 1, 2 });
            this.firstName['g'] = new BarcodeCharacter('g', 71, new byte[] { 1, 2, 2, 1, 1, 4 });
            this.firstName['h'] = new BarcodeCharacter('h', 72, new byte[] { 1, 2, 2, 4, 1, 1 });
            this.firstName['i'] = new BarcodeCharacter('i', 73, new byte[] { 1, 4, 2, 1, 1, 2 });
            this.firstName['j'] = new BarcodeCharacter('j', 74, new byte[] { 1, 4, 2, 2, 1, 1 });
            this.firstName['k'] = new BarcodeCharacter('k', 75, new byte[] { 2, 4, 1, 2, 1, 1 });
            this.firstName['l'] = new BarcodeCharacter('l', 76, new byte[] { 2, 2, 1, 1, 1, 4 });
            this.firstName['m'] = new BarcodeCharacter('m', 77, new byte[] { 4, 1, 3, 1, 1, 1 });
            this.firstName['n'] = new BarcodeCharacter('n', 78, new byte[] { 2, 4, 1, 1, 1, 2 });
            this.firstName['o'] = new BarcodeCharacter('o', 79, new byte[] { 1, 3, 4, 1, 1, 1 });
            this.firstName['p'] = new BarcodeCharacter('p', 80, new byte[] { 1, 1, 1, 2, 4, 2 });
            this.firstName['q'] = new BarcodeCharacter('q', 81, new byte[] { 1, 2, 1, 1, 4, 2 });
            this.firstName['r'] = new BarcodeCharacter('r', 82, new byte[] { 1, 2, 1, 2, 4, 1 });
            this.firstName['s'] = new BarcodeCharacter('s', 83, new byte[] { 1, 1, 4, 2, 1, 2 });
            this.firstName['t'] = new BarcodeCharacter('t', 84, new byte[] { 1, 2, 4, 1, 1, 2 });
            this.firstName['u'] = new BarcodeCharacter('u', 85, new byte[] { 1, 2, 4, 2, 1, 1 });
            this.firstName['v'] = new BarcodeCharacter('v', 86, new byte[] { 4, 1, 1, 2, 1, 2 });
            this.firstName['w'] = new BarcodeCharacter('w', 87, new byte[] { 4, 2, 1, 1, 1, 2 });
            this.firstName['x'] = new BarcodeCharacter('x', 88, new byte[] { 4, 2, 1, 2, 1, 1 });
            this.firstName['y'] = new BarcodeCharacter('y', 89, new byte[] { 2, 1, 2, 1, 4, 1 });
            this.firstName['z'] = new BarcodeCharacter('z', 90, new byte[] { 2, 1, 4, 1, 2, 1 });
            this.firstName['{'] = new BarcodeCharacter('{', 91, new byte[] { 4, 1, 2, 1, 2, 1 });
            this.firstName['|'] = new BarcodeCharacter('|', 92, new byte[] { 1, 1, 1, 1, 4, 3 });
            this.firstName['}'] = new BarcodeCharacter('}', 93, new byte[] { 1, 1, 1, 3, 4, 1 });
            this.firstName['~'] = new BarcodeCharacter('~', 94, new byte[] { 1, 3, 1, 1, 4, 1 });
            // DEL (127) closes the printable run with value 127 − 32 = 95. The entries after it
            // are marker characters, whose values do not follow key order.
            this.firstName['\u007F'] = new BarcodeCharacter('\u007F', 95, new byte[] { 1, 1, 4, 1, 1, 3 });
            // Marker values are ð 102, ñ 97, ò 96, ó 100, ô 98 (Shift), ü 99 (CodeC) and ú 101
            // (CodeA). Together with 0 to 95 above they cover every value from 0 to 102 once, with
            // no gaps or duplicates.
            this.firstName['ð'] = new BarcodeCharacter('ð', 102, new byte[] { 4, 1, 1, 1, 3, 1 });
            this.firstName['ñ'] = new BarcodeCharacter('ñ', 97, new byte[] { 4, 1, 1, 1, 1, 3 });
            this.firstName['ò'] = new BarcodeCharacter('ò', 96, new byte[] { 1, 1, 4, 3, 1, 1 });
            this.firstName['ó'] = new BarcodeCharacter('ó', 100, new byte[] { 1, 1, 4, 1, 3, 1 });
            this.firstName['ô'] = new BarcodeCharacter('ô', 98, new byte[] { 4, 1, 1, 3, 1, 1 });
            this.firstName['ü'] = new BarcodeCharacter('ü', 99, new byte[] { 1, 1, 3, 1, 4, 1 });
            this.firstName['ú'] = new BarcodeCharacter('ú', 101, new byte[] { 3, 1, 1, 1, 4, 1 });
            // Entry used by startSymbol, with value 104 and widths 2+1+1+2+1+4 = 11; it is the
            // only value above 102 in the table.
            this.firstName['ý'] = new BarcodeCharacter('ý', 104, new byte[] { 2, 1, 1, 2, 1, 4 });
            // 'ÿ' has value -1 and seven widths summing to 2+3+3+1+1+1+2 = 13 rather than six
            // summing to 11. It is the only entry with that shape and is not in allowedSymbols.
            this.firstName['ÿ'] = new BarcodeCharacter('ÿ', -1, new byte[] { 2, 3, 3, 1, 1, 1, 2 });
        }

        /// <summary>
        /// Gets and processes input data
        /// </summary>
        /// <returns>Data to encode.</returns>
        protected override string GetDataToEncode(string originalData)
        {
            // Returns the input unchanged: no characters are translated, added or removed here, so
            // markers such as Shift must already be in the string as their characters. A null
            // input comes back as null.
            return originalData;
        }
    }
}
