/*
 * Supplies the Code 128 subset A character table to the shared Code 128 encoder. Initialize fills
 * the inherited firstName table so that each allowed character maps to a BarcodeCharacter holding
 * its symbol value and a pattern array, and it sets the start symbol and the allowed set. The
 * mixed encoder in PdfCode128Barcode creates an instance of this class and reads its StartSymbol,
 * StopSymbol, AllowedSymbols and SymbolMap, and calls its GetSymbolByValue, to borrow these
 * entries. Used on its own, the class passes its data through unchanged, one symbol per character,
 * and picks its check character by symbol value rather than by a remapped key.
 */
namespace Mivoza.Pdf.Graphics
{
    using Mivoza.Pdf.Pcl;
    
    /// <summary>
    /// Represents "Code 128" barcode symbology restricted to character subset A.
    /// </summary>    
    public class PdfCode128ABarcode : PdfCode128Barcode
    {
        /// <summary>
        /// Key of the shift entry, which the table maps to value 98. The mixed encoder appends this
        /// character before a single character that it takes from the other subset.
        /// </summary>
        internal const char Shift = 'ô';
        /// <summary>
        /// Key of the switch-to-subset-C entry, which the table maps to value 99. The mixed encoder
        /// appends it when a run of at least four digits starts.
        /// </summary>
        internal const char CodeC = 'ü';
        /// <summary>
        /// Key of the switch-to-subset-B entry, which the table maps to value 100.
        /// </summary>
        internal const char CodeB = 'û';
        /// <summary>
        /// Initializes a new instance of the PdfCode128ABarcode class.
        /// </summary>
        public PdfCode128ABarcode()
        {
            // Clearing the flag makes GetCheckSumSymbols look up the check character with
            // GetSymbolByValue, because this class never moves keys and so never sets
            // checkKeyOffset.
            isMixedBarcode = false;
        }
        /// <summary>
        /// Initializes a new instance of the PdfCode128ABarcode class with the specified data.
        /// </summary>
        /// <param name="data">The data of this barcode.</param>
        public PdfCode128ABarcode(string data) : base(data)
        {
            // base(data) first runs the parameterless base constructor, which sets the flag to
            // true and assigns Data. The flag is cleared only after that, so it ends up false for
            // this class.
            isMixedBarcode = false;
        }
        /// <summary>
        /// Auto generates initial properties of this barcode.
        /// </summary>
        protected override void Initialize()
        {
            // The base call sets the stop symbol, a zero gap between symbols and the checksum
            // flags first. The lines after it then replace the start symbol and the allowed set
            // with the subset A values.
            base.Initialize();
            // The table below maps 'ù' to value 103. GetCheckSumSymbols seeds its weighted sum
            // with this start value.
            startSymbol = 'ù';
            // Holds control codes 0 to 31, space through underscore, and five extra key
            // characters. Lowercase letters, the backquote and the braces are left out, so this
            // set is narrower than the one in the base class.
            allowedSymbols = "" + '\0' + '\u0001' + '\u0002' + '\u0003' + '\u0004' + '\u0005' + '\u0006' + '\a' +

                '\b' + '\t' + '\n' + '\v' + '\f' + '\r' + '\u000e' + '\u000f' +
                '\u0010' + '\u0011' + '\u0012' + '\u0013' + '\u0014' + '\u0015' + '\u0016' + '\u0017' +
                '\u0018' + '\u0019' + '\u001a' + '\u001b' + '\u001c' + '\u001d' + '\u001e' + '\u001f' +
                " !\"#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\\]^_" +
                "ðñòóô";
            // Each entry is keyed by the character that appears in the encoded string and stores
            // that character, its Code 128 value and its pattern array. Control codes take values
            // 64 to 95 in the order of their codes.
            firstName['\0'] = new BarcodeCharacter('\0', 64, new byte[] { 1, 1, 1, 4, 2, 2 });
            firstName['\u0001'] = new BarcodeCharacter('\u0001', 65, new byte[] { 1, 2, 1, 1, 2, 4 });
            firstName['\u0002'] = new BarcodeCharacter('\u0002', 66, new byte[] { 1, 2, 1, 4, 2, 1 });
            firstName['\u0003'] = new BarcodeCharacter('\u0003', 67, new byte[] { 1, 4, 1, 1, 2, 2 });
            firstName['\u0004'] = new BarcodeCharacter('\u0004', 68, new byte[] { 1, 4, 1, 2, 2, 1 });
            firstName['\u0005'] = new BarcodeCharacter('\u0005', 69, new byte[] { 1, 1, 2, 2, 1, 4 });
            firstName['\u0006'] = new BarcodeCharacter('\u0006', 70, new byte[] { 1, 1, 2, 4, 1, 2 });
            firstName['\a'] = new BarcodeCharacter('\a', 71, new byte[] { 1, 2, 2, 1, 1, 4 });
            firstName['\b'] = new BarcodeCharacter('\b', 72, new byte[] { 1, 2, 2, 4, 1, 1 });
            firstName['\t'] = new BarcodeCharacter('\t', 73, new byte[] { 1, 4, 2, 1, 1, 2 });
            firstName['\n'] = new BarcodeCharacter('\n', 74, new byte[] { 1, 4, 2, 2, 1, 1 });
            firstName['\v'] = new BarcodeCharacter('\v', 75, new byte[] { 2, 4, 1, 2, 1, 1 });
            firstName['\f'] = new BarcodeCharacter('\f', 76, new byte[] { 2, 2, 1, 1, 1, 4 });
            firstName['\r'] = new BarcodeCharacter('\r', 77, new byte[] { 4, 1, 3, 1, 1, 1 });
            firstName['\u000e'] = new BarcodeCharacter('\u000e', 78, new byte[] { 2, 4, 1, 1, 1, 2 });
            firstName['\u000f'] = new BarcodeCharacter('\u000f', 79, new byte[] { 1, 3, 4, 1, 1, 1 });
            firstName['\u0010'] = new BarcodeCharacter('\u0010', 80, new byte[] { 1, 1, 1, 2, 4, 2 });
            firstName['\u0011'] = new BarcodeCharacter('\u0011', 81, new byte[] { 1, 2, 1, 1, 4, 2 });
            firstName['\u0012'] = new BarcodeCharacter('\u0012', 82, new byte[] { 1, 2, 1, 2, 4, 1 });
            firstName['\u0013'] = new BarcodeCharacter('\u0013', 83, new byte[] { 1, 1, 4, 2, 1, 2 });
            firstName['\u0014'] = new BarcodeCharacter('\u0014', 84, new byte[] { 1, 2, 4, 1, 1, 2 });
            firstName['\u0015'] = new BarcodeCharacter('\u0015', 85, new byte[] { 1, 2, 4, 2, 1, 1 });
            firstName['\u0016'] = new BarcodeCharacter('\u0016', 86, new byte[] { 4, 1, 1, 2, 1, 2 });
            firstName['\u0017'] = new BarcodeCharacter('\u0017', 87, new byte[] { 4, 2, 1, 1, 1, 2 });
            firstName['\u0018'] = new BarcodeCharacter('\u0018', 88, new byte[] { 4, 2, 1, 2, 1, 1 });
            firstName['\u0019'] = new BarcodeCharacter('\u0019', 89, new byte[] { 2, 1, 2, 1, 4, 1 });
            firstName['\u001a'] = new BarcodeCharacter('\u001a', 90, new byte[] { 2, 1, 4, 1, 2, 1 });
            firstName['\u001b'] = new BarcodeCharacter('\u001b', 91, new byte[] { 4, 1, 2, 1, 2, 1 });
            firstName['\u001c'] = new BarcodeCharacter('\u001c', 92, new byte[] { 1, 1, 1, 1, 4, 3 });
            firstName['\u001d'] = new BarcodeCharacter('\u001d', 93, new byte[] { 1, 1, 1, 3, 4, 1 });
            firstName['\u001e'] = new BarcodeCharacter('\u001e', 94, new byte[] { 1, 3, 1, 1, 4, 1 });
            firstName['\u001f'] = new BarcodeCharacter('\u001f', 95, new byte[] { 1, 1, 4, 1, 1, 3 });
            // Printable characters take values 0 to 63 in code order, from space at 0 to
            // underscore at 63. This is why 'A' is 33 and 'B' is 34.
            firstName[' '] = new BarcodeCharacter(' ', 0, new byte[] { 2, 1, 2, 2, 2, 2 });
            firstName['!'] = new BarcodeCharacter('!', 1, new byte[] { 2, 2, 2, 1, 2, 2 });
            firstName['"'] = new BarcodeCharacter('"', 2, new byte[] { 2, 2, 2, 2, 2, 1 });
            firstName['#'] = new BarcodeCharacter('#', 3, new byte[] { 1, 2, 1, 2, 2, 3 });
            firstName['$'] = new BarcodeCharacter('$', 4, new byte[] { 1, 2, 1, 3, 2, 2 });
            firstName['%'] = new BarcodeCharacter('%', 5, new byte[] { 1, 3, 1, 2, 2, 2 });
            firstName['&'] = new BarcodeCharacter('&', 6, new byte[] { 1, 2, 2, 2, 1, 3 });
            firstName['\''] = new BarcodeCharacter('\'', 7, new byte[] { 1, 2, 2, 3, 1, 2 });
            firstName['('] = new BarcodeCharacter('(', 8, new byte[] { 1, 3, 2, 2, 1, 2 });
            firstName[')'] = new BarcodeCharacter(')', 9, new byte[] { 2, 2, 1, 2, 1, 3 });
            firstName['*'] = new BarcodeCharacter('*', 10, new byte[] { 2, 2, 1, 3, 1, 2 });
            firstName['+'] = new BarcodeCharacter('+', 11, new byte[] { 2, 3, 1, 2, 1, 2 });
            firstName[','] = new BarcodeCharacter(',', 12, new byte[] { 1, 1, 2, 2, 3, 2 });
            firstName['-'] = new BarcodeCharacter('-', 13, new byte[] { 1, 2, 2, 1, 3, 2 });
            firstName['.'] = new BarcodeCharacter('.', 14, new byte[] { 1, 2, 2, 2, 3, 1 });
            firstName['/'] = new BarcodeCharacter('/', 15, new byte[] { 1, 1, 3, 2, 2, 2 });
            firstName['0'] = new BarcodeCharacter('0', 16, new byte[] { 1, 2, 3, 1, 2, 2 });
            firstName['1'] = new BarcodeCharacter('1', 17, new byte[] { 1, 2, 3, 2, 2, 1 });
            firstName['2'] = new BarcodeCharacter('2', 18, new byte[] { 2, 2, 3, 2, 1, 1 });
            firstName['3'] = new BarcodeCharacter('3', 19, new byte[] { 2, 2, 1, 1, 3, 2 });
            firstName['4'] = new BarcodeCharacter('4', 20, new byte[] { 2, 2, 1, 2, 3, 1 });
            firstName['5'] = new BarcodeCharacter('5', 21, new byte[] { 2, 1, 3, 2, 1, 2 });
            firstName['6'] = new BarcodeCharacter('6', 22, new byte[] { 2, 2, 3, 1, 1, 2 });
            firstName['7'] = new BarcodeCharacter('7', 23, new byte[] { 3, 1, 2, 1, 3, 1 });
            firstName['8'] = new BarcodeCharacter('8', 24, new byte[] { 3, 1, 1, 2, 2, 2 });
            firstName['9'] = new BarcodeCharacter('9', 25, new byte[] { 3, 2, 1, 1, 2, 2 });
            firstName[':'] = new BarcodeCharacter(':', 26, new byte[] { 3, 2, 1, 2, 2, 1 });
            firstName[';'] = new BarcodeCharacter(';', 27, new byte[] { 3, 1, 2, 2, 1, 2 });
            firstName['<'] = new BarcodeCharacter('<', 28, new byte[] { 3, 2, 2, 1, 1, 2 });
            firstName['='] = new BarcodeCharacter('=', 29, new byte[] { 3, 2, 2, 2, 1, 1 });
            firstName['>'] = new BarcodeCharacter('>', 30, new byte[] { 2, 1, 2, 1, 2, 3 });
            firstName['?'] = new BarcodeCharacter('?', 31, new byte[] { 2, 1, 2, 3, 2, 1 });
            firstName['@'] = new BarcodeCharacter('@', 32, new byte[] { 2, 3, 2, 1, 2, 1 });
            firstName['A'] = new BarcodeCharacter('A', 33, new byte[] { 1, 1, 1, 3, 2, 3 });
            firstName['B'] = new BarcodeCharacter('B', 34, new byte[] { 1, 3, 1, 1, 2, 3 });
            firstName['C'] = new BarcodeCharacter('C', 35, new byte[] { 1, 3, 1, 3, 2, 1 });
            firstName['D'] = new BarcodeCharacter('D', 36, new byte[] { 1, 1, 2, 3, 1, 3 });
            firstName['E'] = new BarcodeCharacter('E', 37, new byte[] { 1, 3, 2, 1, 1, 3 });
            firstName['F'] = new BarcodeCharacter('F', 38, new byte[] { 1, 3, 2, 3, 1, 1 });
            firstName['G'] = new BarcodeCharacter('G', 39, new byte[] { 2, 1, 1, 3, 1, 3 });
            firstName['H'] = new BarcodeCharacter('H', 40, new byte[] { 2, 3, 1, 1, 1, 3 });
            firstName['I'] = new BarcodeCharacter('I', 41, new byte[] { 2, 3, 1, 3, 1, 1 });
            firstName['J'] = new BarcodeCharacter('J', 42, new byte[] { 1, 1, 2, 1, 3, 3 });
            firstName['K'] = new BarcodeCharacter('K', 43, new byte[] { 1, 1, 2, 3, 3, 1 });
            firstName['L'] = new BarcodeCharacter('L', 44, new byte[] { 1, 3, 2, 1, 3, 1 });
            firstName['M'] = new BarcodeCharacter('M', 45, new byte[] { 1, 1, 3, 1, 2, 3 });
            firstName['N'] = new BarcodeCharacter('N', 46, new byte[] { 1, 1, 3, 3, 2, 1 });
            firstName['O'] = new BarcodeCharacter('O', 47, new byte[] { 1, 3, 3, 1, 2, 1 });
            firstName['P'] = new BarcodeCharacter('P', 48, new byte[] { 3, 1, 3, 1, 2, 1 });
            firstName['Q'] = new BarcodeCharacter('Q', 49, new byte[] { 2, 1, 1, 3, 3, 1 });
            firstName['R'] = new BarcodeCharacter('R', 50, new byte[] { 2, 3, 1, 1, 3, 1 });
            firstName['S'] = new BarcodeCharacter('S', 51, new byte[] { 2, 1, 3, 1, 1, 3 });
            firstName['T'] = new BarcodeCharacter('T', 52, new byte[] { 2, 1, 3, 3, 1, 1 });
            firstName['U'] = new BarcodeCharacter('U', 53, new byte[] { 2, 1, 3, 1, 3, 1 });
            firstName['V'] = new BarcodeCharacter('V', 54, new byte[] { 3, 1, 1, 1, 2, 3 });
            firstName['W'] = new BarcodeCharacter('W', 55, new byte[] { 3, 1, 1, 3, 2, 1 });
            firstName['X'] = new BarcodeCharacter('X', 56, new byte[] { 3, 3, 1, 1, 2, 1 });
            firstName['Y'] = new BarcodeCharacter('Y', 57, new byte[] { 3, 1, 2, 1, 1, 3 });
            firstName['Z'] = new BarcodeCharacter('Z', 58, new byte[] { 3, 1, 2, 3, 1, 1 });
            firstName['['] = new BarcodeCharacter('[', 59, new byte[] { 3, 3, 2, 1, 1, 1 });
            firstName['\\'] = new BarcodeCharacter('\\', 60, new byte[] { 3, 1, 4, 1, 1, 1 });
            firstName[']'] = new BarcodeCharacter(']', 61, new byte[] { 2, 2, 1, 4, 1, 1 });
            firstName['^'] = new BarcodeCharacter('^', 62, new byte[] { 4, 3, 1, 1, 1, 1 });
            firstName['_'] = new BarcodeCharacter('_', 63, new byte[] { 1, 1, 1, 2, 2, 4 });
            // The five extra characters from the allowed set, plus 'ü' and 'û', map to values 96
            // to 102. The encoder emits these keys, not user text, for shifts and for subset
            // switches.
            firstName['ð'] = new BarcodeCharacter('ð', 102, new byte[] { 4, 1, 1, 1, 3, 1 });
            firstName['ñ'] = new BarcodeCharacter('ñ', 97, new byte[] { 4, 1, 1, 1, 1, 3 });
            firstName['ò'] = new BarcodeCharacter('ò', 96, new byte[] { 1, 1, 4, 3, 1, 1 });
            firstName['ó'] = new BarcodeCharacter('ó', 101, new byte[] { 3, 1, 1, 1, 4, 1 });
            firstName['ô'] = new BarcodeCharacter('ô', 98, new byte[] { 4, 1, 1, 3, 1, 1 });
            firstName['ü'] = new BarcodeCharacter('ü', 99, new byte[] { 1, 1, 3, 1, 4, 1 });
            firstName['û'] = new BarcodeCharacter('û', 100, new byte[] { 1, 1, 4, 1, 3, 1 });
            // Start entry, value 103. It appears only as startSymbol and is never part of the
            // encoded data string.
            firstName['ù'] = new BarcodeCharacter('ù', 103, new byte[] { 2, 1, 1, 4, 1, 2 });
            // Stop entry, the only pattern with seven entries. Its value of -1 never reaches a
            // checksum in these files, because the stop symbol is never part of the string that
            // the checksum loop walks.
            firstName['ÿ'] = new BarcodeCharacter('ÿ', -1, new byte[] { 2, 3, 3, 1, 1, 1, 2 });
        }
        
        /// <summary>
        /// The data is encoded as is, so the base checksum loop weights each character by its
        /// position. For example, "AB" gives 103 + 33×1 + 34×2 = 204, and 204 mod 103 = 101, which
        /// GetSymbolByValue turns into the check symbol.
        /// </summary>
        protected override string GetDataToEncode(string originalData)
        {
            return originalData;
        }
    }
}
