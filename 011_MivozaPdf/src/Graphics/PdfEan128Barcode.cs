/*
 * Produces a Code 128 barcode variant whose encoded content starts with the character '\xF0' and a
 * caller-supplied application identifier, and whose readable text shows that identifier in
 * parentheses before the data. Initialize replaces the inherited start symbol, allowed-character
 * list and character table. GetBarcodeSymbols wraps the output of GetDataToEncode in optional
 * start and stop symbols, and GetBarcodeText builds the printed label. Both read the
 * applicationIdentifier field, the inherited data and the checksum from GetCheckSumSymbols when
 * they are called, so the identifier must be set before either runs for it to appear.
 */
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the GS1-128 barcode symbology.
    /// </summary>
    public class PdfEan128Barcode : PdfCode128Barcode
    {
        /// <summary>
        /// Inserted between the '\xF0' prefix and the data when encoding, and shown in parentheses
        /// in the label; nothing checks it, so a null value concatenates as an empty string in both
        /// places.
        /// </summary>
        private string applicationIdentifier;

        /// <summary>
        /// Creates new instance of PdfEan128Barcode.
        /// </summary>
        public PdfEan128Barcode()
        {
            // Cleared after the base constructor has run, so an instance starts as a non-mixed
            // barcode whatever the base set.
            isMixedBarcode = false;
        }

        /// <summary>
        /// Creates new instance of PdfEan128Barcode.
        /// </summary>
        /// <param name="data">Barcode value.</param>
        public PdfEan128Barcode(string data) : base(data)
        {
            // Same as the parameterless constructor: the value passed to the base is kept there,
            // and the mixed flag is forced off afterwards.
            isMixedBarcode = false;
        }

        /// <summary>
        /// Gets or sets the application identifier that precedes the barcode value.
        /// </summary>
        public string ApplicationIdentifier
        {
            get
            {
                return applicationIdentifier;
            }
            set
            {
                // Stored without validation; it affects only output produced after this
                // assignment, because the encoding and label methods read the field each time they
                // run.
                applicationIdentifier = value;
            }
        }

        /// <summary>
        /// Initialize barcode symbols dictionaries.
        /// </summary>
        protected override void Initialize()
        {
            // Runs first so that the start symbol, allowed list and table entries set below
            // replace those prepared by the base class rather than being overwritten by it.
            base.Initialize();

            // Matches the '\xFD' table entry below, which carries value 104; GetBarcodeSymbols
            // emits it only when showStartStopCharacters is true.
            startSymbol = '\xFD';
            // Covers every character from space through '\x7F', followed by '\xF0' to '\xF4'.
            allowedSymbols = " !\"#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\\]^_`abcdefghijklmnopqrstuvwxyz{|}~\x7F\xF0\xF1\xF2\xF3\xF4";

            // Each entry pairs a character with its symbol value and six element widths; for the
            // printable characters the value is the character code minus 32, so ' ' (32) gets 0,
            // '0' (48) gets 16 and '\x7F' (127) gets 95.
            firstName[' '] = new BarcodeCharacter(' ', 0, new byte[] { 2, 1, 2, 2, 2, 2 });
            firstName['!' ] = new BarcodeCharacter('!', 1, new byte[] { 2, 2, 2, 1, 2, 2 });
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
            firstName['`'] = new BarcodeCharacter('`', 64, new byte[] { 1, 1, 1, 4, 2, 2 });
            firstName['a'] = new BarcodeCharacter('a', 65, new byte[] { 1, 2, 1, 1, 2, 4 });
            firstName['b'] = new BarcodeCharacter('b', 66, new byte[] { 1, 2, 1, 4, 2, 1 });
            firstName['c'] = new BarcodeCharacter('c', 67, new byte[] { 1, 4, 1, 1, 2, 2 });
            firstName['d'] = new BarcodeCharacter('d', 68, new byte[] { 1, 4, 1, 2, 2, 1 });
            firstName['e'] = new BarcodeCharacter('e', 69, new byte[] { 1, 1, 2, 2, 1, 4 });
            firstName['f'] = new BarcodeCharacter('f', 70, new byte[] { 1, 1, 2, 4, 1, 2 });
            firstName['g'] = new BarcodeCharacter('g', 71, new byte[] { 1, 2, 2, 1, 1, 4 });
            firstName['h'] = new BarcodeCharacter('h', 72, new byte[] { 1, 2, 2, 4, 1, 1 });
            firstName['i'] = new BarcodeCharacter('i', 73, new byte[] { 1, 4, 2, 1, 1, 2 });
            firstName['j'] = new BarcodeCharacter('j', 74, new byte[] { 1, 4, 2, 2, 1, 1 });
            firstName['k'] = new BarcodeCharacter('k', 75, new byte[] { 2, 4, 1, 2, 1, 1 });
            firstName['l'] = new BarcodeCharacter('l', 76, new byte[] { 2, 2, 1, 1, 1, 4 });
            firstName['m'] = new BarcodeCharacter('m', 77, new byte[] { 4, 1, 3, 1, 1, 1 });
            firstName['n'] = new BarcodeCharacter('n', 78, new byte[] { 2, 4, 1, 1, 1, 2 });
            firstName['o'] = new BarcodeCharacter('o', 79, new byte[] { 1, 3, 4, 1, 1, 1 });
            firstName['p'] = new BarcodeCharacter('p', 80, new byte[] { 1, 1, 1, 2, 4, 2 });
            firstName['q'] = new BarcodeCharacter('q', 81, new byte[] { 1, 2, 1, 1, 4, 2 });
            firstName['r'] = new BarcodeCharacter('r', 82, new byte[] { 1, 2, 1, 2, 4, 1 });
            firstName['s'] = new BarcodeCharacter('s', 83, new byte[] { 1, 1, 4, 2, 1, 2 });
            firstName['t'] = new BarcodeCharacter('t', 84, new byte[] { 1, 2, 4, 1, 1, 2 });
            firstName['u'] = new BarcodeCharacter('u', 85, new byte[] { 1, 2, 4, 2, 1, 1 });
            firstName['v'] = new BarcodeCharacter('v', 86, new byte[] { 4, 1, 1, 2, 1, 2 });
            firstName['w'] = new BarcodeCharacter('w', 87, new byte[] { 4, 2, 1, 1, 1, 2 });
            firstName['x'] = new BarcodeCharacter('x', 88, new byte[] { 4, 2, 1, 2, 1, 1 });
            firstName['y'] = new BarcodeCharacter('y', 89, new byte[] { 2, 1, 2, 1, 4, 1 });
            firstName['z'] = new BarcodeCharacter('z', 90, new byte[] { 2, 1, 4, 1, 2, 1 });
            firstName['{'] = new BarcodeCharacter('{', 91, new byte[] { 4, 1, 2, 1, 2, 1 });
            firstName['|'] = new BarcodeCharacter('|', 92, new byte[] { 1, 1, 1, 1, 4, 3 });
            firstName['}'] = new BarcodeCharacter('}', 93, new byte[] { 1, 1, 1, 3, 4, 1 });
            firstName['~'] = new BarcodeCharacter('~', 94, new byte[] { 1, 3, 1, 1, 4, 1 });
            firstName['\x7F'] = new BarcodeCharacter('\x7F', 95, new byte[] { 1, 1, 4, 1, 1, 3 });
            // The characters '\xF0' to '\xF6' are not numbered in code order: '\xF0' maps to 102,
            // '\xF1' to 97 and '\xF2' to 96, so each value must be read from its own entry. '\xF0'
            // is the character that GetDataToEncode places at the front of the encoded data.
            firstName['\xF0'] = new BarcodeCharacter('\xF0', 102, new byte[] { 4, 1, 1, 1, 3, 1 });
            firstName['\xF1'] = new BarcodeCharacter('\xF1', 97, new byte[] { 4, 1, 1, 1, 1, 3 });
            firstName['\xF2'] = new BarcodeCharacter('\xF2', 96, new byte[] { 1, 1, 4, 3, 1, 1 });
            firstName['\xF3'] = new BarcodeCharacter('\xF3', 100, new byte[] { 1, 1, 4, 1, 3, 1 });
            firstName['\xF4'] = new BarcodeCharacter('\xF4', 98, new byte[] { 4, 1, 1, 3, 1, 1 });
            firstName['\xF5'] = new BarcodeCharacter('\xF5', 99, new byte[] { 1, 1, 3, 1, 4, 1 });
            firstName['\xF6'] = new BarcodeCharacter('\xF6', 101, new byte[] { 3, 1, 1, 1, 4, 1 }); 
            // Entry for the startSymbol chosen above, with value 104.
            firstName['\xFD'] = new BarcodeCharacter('\xFD', 104, new byte[] { 2, 1, 1, 2, 1, 4 });
            // The only entry with seven widths instead of six, and the only one with value -1.
            firstName['\xFF'] = new BarcodeCharacter('\xFF', -1, new byte[] { 2, 3, 3, 1, 1, 1, 2 });
        }

        /// <summary>
        /// Gets value of barcode text to encode.
        /// </summary>
        /// <param name="originalData">Original barcode text.</param>
        /// <returns>Value of barcode text to encode.</returns>
        protected override string GetDataToEncode(string originalData)
        {
            // The prefix order is fixed: '\xF0', then the identifier, then the given text. With
            // identifier "01" and text "12345" the result is "\xF0" followed by "0112345". A null
            // identifier gives "\xF0" followed by "12345". GetBarcodeSymbols passes data that
            // already ends with the checksum character, so that character comes after the data.
            return "\xF0" + applicationIdentifier + originalData;
        }

        /// <summary>
        /// Gets barcode displayed text.
        /// </summary>
        /// <returns>Barcode text.</returns>
        protected override string GetBarcodeText()
        {
            // Stays empty unless showCheckSum is true and a checksum array is returned, so the
            // label can leave out the checksum while the encoded symbols still contain it.
            string checkSumText = "";
            if (showCheckSum)
            {
                char[] characters = GetCheckSumSymbols();
                // Only the first checksum character is shown; a null array leaves the label
                // without one.
                if (characters != null)
                {
                    checkSumText = new string(characters[0], 1);
                }
            }

            // With identifier "01", data "12345" and a shown checksum 'X', the label is
            // "(01)12345X". The parentheses are added even when the identifier is null or empty,
            // which produces "()12345".
            return "(" + applicationIdentifier + ")" + data + checkSumText;
        }

        /// <summary>
        /// Gets value of barcode symbols to encode.
        /// </summary>
        /// <returns>Barcode symbols to encode.</returns>
        protected override string GetBarcodeSymbols()
        {
            // Each side is added only when showStartStopCharacters is true and that symbol is not
            // '\0'; otherwise it contributes an empty string.
            string a = startSymbol != '\0' && showStartStopCharacters ? new string(startSymbol, 1) : "";
            string b = stopSymbol != '\0' && showStartStopCharacters ? new string(stopSymbol, 1) : "";
            // The checksum is fetched here whatever showCheckSum says, and only its first
            // character is used.
            char[] characters = GetCheckSumSymbols();
            string checkSum = new string(characters[0], 1);
            // The final layout is start, '\xF0', identifier, data, checksum character, stop. With
            // both ends shown, identifier "01" and data "12345", that gives '\xFD', '\xF0',
            // "0112345", the checksum character and then the stop symbol.
            string barcode = a + GetDataToEncode(data + checkSum) + b;
            return barcode;
        }
    }
}
