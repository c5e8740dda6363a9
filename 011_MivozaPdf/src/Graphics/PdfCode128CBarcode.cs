/*
 * Encodes digit strings as barcode symbols that each carry two digits, with 'ð' (FNC1) kept as a
 * symbol of its own. Initialize fills the firstName table with one BarcodeCharacter per key,
 * holding a value and a width pattern. GetDataToEncode packs the digits two per char so that each
 * packed char is itself a table key. GetCheckSumSymbols packs GetDataForChecksum's string the same
 * way and weights the resulting values into a modulo-103 total. GetFnc1CheckSymbol computes the
 * same kind of total for data that follows an FNC1. Both checksums read the start symbol's value
 * from the table, so Initialize must have run before either is called.
 */
using System;
using System.Text;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    public class PdfCode128CBarcode : PdfCode128Barcode
    {
        /// <summary>
        /// Both constants are keys of the table filled in Initialize, where 'ú' carries value 101
        /// and 'û' value 100.
        /// </summary>
        internal const char CodeA = 'ú';
        internal const char CodeB = 'û';

        public PdfCode128CBarcode()
        {
        }

        public PdfCode128CBarcode(string data)
            : base(data)
        {
        }

        /// <summary>
        /// Rebuilds the table and settings for this class; the packing and both checksums look
        /// values up here.
        /// </summary>
        protected override void Initialize()
        {
            // The base runs first, so the start symbol, allowed set and entries written below take
            // the place of any it set for the same fields and keys.
            base.Initialize();
            // 'þ' is the start symbol, and its table value of 105 is where both checksum sums
            // begin.
            this.startSymbol = 'þ';
            // Only digits and FNC1 are accepted; any other char in a digit run reaches Int32.Parse
            // in GetDataToEncode, which throws a FormatException.
            this.allowedSymbols = "0123456789ð";
            this.firstName['\0'] = new BarcodeCharacter('\u0000', 0, new byte[]{2, 1, 2, 2, 2, 2});
            this.firstName['\u0001'] = new BarcodeCharacter('\u0001', 1, new byte[]{2, 2, 2, 1, 2, 2});
            this.firstName['\u0002'] = new BarcodeCharacter('\u0002', 2, new byte[]{2, 2, 2, 2, 2, 1});
            this.firstName['\u0003'] = new BarcodeCharacter('\u0003', 3, new byte[]{1, 2, 1, 2, 2, 3});
            this.firstName['\u0004'] = new BarcodeCharacter('\u0004', 4, new byte[]{1, 2, 1, 3, 2, 2});
            this.firstName['\u0005'] = new BarcodeCharacter('\u0005', 5, new byte[]{1, 3, 1, 2, 2, 2});
            this.firstName['\u0006'] = new BarcodeCharacter('\u0006', 6, new byte[]{1, 2, 2, 2, 1, 3});
            this.firstName['\u0007'] = new BarcodeCharacter('\u0007', 7, new byte[]{1, 2, 2, 3, 1, 2});
            this.firstName['\u0008'] = new BarcodeCharacter('\u0008', 8, new byte[]{1, 3, 2, 2, 1, 2});
            this.firstName['\t'] = new BarcodeCharacter('\t', 9, new byte[]{2, 2, 1, 2, 1, 3});
            this.firstName['\n'] = new BarcodeCharacter('\n', 10, new byte[]{2, 2, 1, 3, 1, 2});
            this.firstName['\u000b'] = new BarcodeCharacter('\u000b', 11, new byte[]{2, 3, 1, 2, 1, 2});
            this.firstName['\f'] = new BarcodeCharacter('\f', 12, new byte[]{1, 1, 2, 2, 3, 2});
            this.firstName['\r'] = new BarcodeCharacter('\r', 13, new byte[]{1, 2, 2, 1, 3, 2});
            this.firstName['\u000e'] = new BarcodeCharacter('\u000e', 14, new byte[]{1, 2, 2, 2, 3, 1});
            this.firstName['\u000f'] = new BarcodeCharacter('\u000f', 15, new byte[]{1, 1, 3, 2, 2, 2});
            this.firstName['\u0010'] = new BarcodeCharacter('\u0010', 16, new byte[]{1, 2, 3, 1, 2, 2});
            this.firstName['\u0011'] = new BarcodeCharacter('\u0011', 17, new byte[]{1, 2, 3, 2, 2, 1});
            this.firstName['\u0012'] = new BarcodeCharacter('\u0012', 18, new byte[]{2, 2, 3, 2, 1, 1});
            this.firstName['\u0013'] = new BarcodeCharacter('\u0013', 19, new byte[]{2, 2, 1, 1, 3, 2});
            this.firstName['\u0014'] = new BarcodeCharacter('\u0014', 20, new byte[]{2, 2, 1, 2, 3, 1});
            this.firstName['\u0015'] = new BarcodeCharacter('\u0015', 21, new byte[]{2, 1, 3, 2, 1, 2});
            this.firstName['\u0016'] = new BarcodeCharacter('\u0016', 22, new byte[]{2, 2, 3, 1, 1, 2});
            this.firstName['\u0017'] = new BarcodeCharacter('\u0017', 23, new byte[]{3, 1, 2, 1, 3, 1});
            this.firstName['\u0018'] = new BarcodeCharacter('\u0018', 24, new byte[]{3, 1, 1, 2, 2, 2});
            this.firstName['\u0019'] = new BarcodeCharacter('\u0019', 25, new byte[]{3, 2, 1, 1, 2, 2});
            this.firstName['\u001a'] = new BarcodeCharacter('\u001a', 26, new byte[]{3, 2, 1, 2, 2, 1});
            this.firstName['\u001b'] = new BarcodeCharacter('\u001b', 27, new byte[]{3, 1, 2, 2, 1, 2});
            this.firstName['\u001c'] = new BarcodeCharacter('\u001c', 28, new byte[]{3, 2, 2, 1, 1, 2});
            this.firstName['\u001d'] = new BarcodeCharacter('\u001d', 29, new byte[]{3, 2, 2, 2, 1, 1});
            this.firstName['\u001e'] = new BarcodeCharacter('\u001e', 30, new byte[]{2, 1, 2, 1, 2, 3});
            this.firstName['\u001f'] = new BarcodeCharacter('\u001f', 31, new byte[]{2, 1, 2, 3, 2, 1});
            this.firstName[' '] = new BarcodeCharacter(' ', 32, new byte[]{2, 3, 2, 1, 2, 1});
            this.firstName['!'] = new BarcodeCharacter('!', 33, new byte[]{1, 1, 1, 3, 2, 3});
            this.firstName['\"'] = new BarcodeCharacter('\"', 34, new byte[]{1, 3, 1, 1, 2, 3});
            this.firstName['#'] = new BarcodeCharacter('#', 35, new byte[]{1, 3, 1, 3, 2, 1});
            this.firstName['$'] = new BarcodeCharacter('$', 36, new byte[]{1, 1, 2, 3, 1, 3});
            this.firstName['%'] = new BarcodeCharacter('%', 37, new byte[]{1, 3, 2, 1, 1, 3});
            this.firstName['&'] = new BarcodeCharacter('&', 38, new byte[]{1, 3, 2, 3, 1, 1});
            this.firstName['\''] = new BarcodeCharacter('\'', 39, new byte[]{2, 1, 1, 3, 1, 3});
            this.firstName['('] = new BarcodeCharacter('(', 40, new byte[]{2, 3, 1, 1, 1, 3});
            this.firstName[')'] = new BarcodeCharacter(')', 41, new byte[]{2, 3, 1, 3, 1, 1});
            this.firstName['*'] = new BarcodeCharacter('*', 42, new byte[]{1, 1, 2, 1, 3, 3});
            this.firstName['+'] = new BarcodeCharacter('+', 43, new byte[]{1, 1, 2, 3, 3, 1});
            this.firstName[','] = new BarcodeCharacter(',', 44, new byte[]{1, 3, 2, 1, 3, 1});
            this.firstName['-'] = new BarcodeCharacter('-', 45, new byte[]{1, 1, 3, 1, 2, 3});
            this.firstName['.'] = new BarcodeCharacter('.', 46, new byte[]{1, 1, 3, 3, 2, 1});
            this.firstName['/'] = new BarcodeCharacter('/', 47, new byte[]{1, 3, 3, 1, 2, 1});
            this.firstName['0'] = new BarcodeCharacter('0', 48, new byte[]{3, 1, 3, 1, 2, 1});
            this.firstName['1'] = new BarcodeCharacter('1', 49, new byte[]{2, 1, 1, 3, 3, 1});
            this.firstName['2'] = new BarcodeCharacter('2', 50, new byte[]{2, 3, 1, 1, 3, 1});
            this.firstName['3'] = new BarcodeCharacter('3', 51, new byte[]{2, 1, 3, 1, 1, 3});
            this.firstName['4'] = new BarcodeCharacter('4', 52, new byte[]{2, 1, 3, 3, 1, 1});
            this.firstName['5'] = new BarcodeCharacter('5', 53, new byte[]{2, 1, 3, 1, 3, 1});
            this.firstName['6'] = new BarcodeCharacter('6', 54, new byte[]{3, 1, 1, 1, 2, 3});
            this.firstName['7'] = new BarcodeCharacter('7', 55, new byte[]{3, 1, 1, 3, 2, 1});
            this.firstName['8'] = new BarcodeCharacter('8', 56, new byte[]{3, 3, 1, 1, 2, 1});
            this.firstName['9'] = new BarcodeCharacter('9', 57, new byte[]{3, 1, 2, 1, 1, 3});
            this.firstName[':'] = new BarcodeCharacter(':', 58, new byte[]{3, 1, 2, 3, 1, 1});
            this.firstName[';'] = new BarcodeCharacter(';', 59, new byte[]{3, 3, 2, 1, 1, 1});
            this.firstName['<'] = new BarcodeCharacter('<', 60, new byte[]{3, 1, 4, 1, 1, 1});
            this.firstName['='] = new BarcodeCharacter('=', 61, new byte[]{2, 2, 1, 4, 1, 1});
            this.firstName['>'] = new BarcodeCharacter('>', 62, new byte[]{4, 3, 1, 1, 1, 1});
            this.firstName['?'] = new BarcodeCharacter('?', 63, new byte[]{1, 1, 1, 2, 2, 4});
            this.firstName['@'] = new BarcodeCharacter('@', 64, new byte[]{1, 1, 1, 4, 2, 2});
            this.firstName['A'] = new BarcodeCharacter('A', 65, new byte[]{1, 2, 1, 1, 2, 4});
            this.firstName['B'] = new BarcodeCharacter('B', 66, new byte[]{1, 2, 1, 4, 2, 1});
            this.firstName['C'] = new BarcodeCharacter('C', 67, new byte[]{1, 4, 1, 1, 2, 2});
            this.firstName['D'] = new BarcodeCharacter('D', 68, new byte[]{1, 4, 1, 2, 2, 1});
            this.firstName['E'] = new BarcodeCharacter('E', 69, new byte[]{1, 1, 2, 2, 1, 4});
            this.firstName['F'] = new BarcodeCharacter('F', 70, new byte[]{1, 1, 2, 4, 1, 2});
            this.firstName['G'] = new BarcodeCharacter('G', 71, new byte[]{1, 2, 2, 1, 1, 4});
            this.firstName['H'] = new BarcodeCharacter('H', 72, new byte[]{1, 2, 2, 4, 1, 1});
            this.firstName['I'] = new BarcodeCharacter('I', 73, new byte[]{1, 4, 2, 1, 1, 2});
            this.firstName['J'] = new BarcodeCharacter('J', 74, new byte[]{1, 4, 2, 2, 1, 1});
            this.firstName['K'] = new BarcodeCharacter('K', 75, new byte[]{2, 4, 1, 2, 1, 1});
            this.firstName['L'] = new BarcodeCharacter('L', 76, new byte[]{2, 2, 1, 1, 1, 4});
            this.firstName['M'] = new BarcodeCharacter('M', 77, new byte[]{4, 1, 3, 1, 1, 1});
            this.firstName['N'] = new BarcodeCharacter('N', 78, new byte[]{2, 4, 1, 1, 1, 2});
            this.firstName['O'] = new BarcodeCharacter('O', 79, new byte[]{1, 3, 4, 1, 1, 1});
            this.firstName['P'] = new BarcodeCharacter('P', 80, new byte[]{1, 1, 1, 2, 4, 2});
            this.firstName['Q'] = new BarcodeCharacter('Q', 81, new byte[]{1, 2, 1, 1, 4, 2});
            this.firstName['R'] = new BarcodeCharacter('R', 82, new byte[]{1, 2, 1, 2, 4, 1});
            this.firstName['S'] = new BarcodeCharacter('S', 83, new byte[]{1, 1, 4, 2, 1, 2});
            this.firstName['T'] = new BarcodeCharacter('T', 84, new byte[]{1, 2, 4, 1, 1, 2});
            this.firstName['U'] = new BarcodeCharacter('U', 85, new byte[]{1, 2, 4, 2, 1, 1});
            this.firstName['V'] = new BarcodeCharacter('V', 86, new byte[]{4, 1, 1, 2, 1, 2});
            this.firstName['W'] = new BarcodeCharacter('W', 87, new byte[]{4, 2, 1, 1, 1, 2});
            this.firstName['X'] = new BarcodeCharacter('X', 88, new byte[]{4, 2, 1, 2, 1, 1});
            this.firstName['Y'] = new BarcodeCharacter('Y', 89, new byte[]{2, 1, 2, 1, 4, 1});
            this.firstName['Z'] = new BarcodeCharacter('Z', 90, new byte[]{2, 1, 4, 1, 2, 1});
            this.firstName['['] = new BarcodeCharacter('[', 91, new byte[]{4, 1, 2, 1, 2, 1});
            this.firstName['\\'] = new BarcodeCharacter('\\', 92, new byte[]{1, 1, 1, 1, 4, 3});
            this.firstName[']'] = new BarcodeCharacter(']', 93, new byte[]{1, 1, 1, 3, 4, 1});
            this.firstName['^'] = new BarcodeCharacter('^', 94, new byte[]{1, 3, 1, 1, 4, 1});
            this.firstName['_'] = new BarcodeCharacter('_', 95, new byte[]{1, 1, 4, 1, 1, 3});
            this.firstName['`'] = new BarcodeCharacter('`', 96, new byte[]{1, 1, 4, 3, 1, 1});
            this.firstName['a'] = new BarcodeCharacter('a', 97, new byte[]{4, 1, 1, 1, 1, 3});
            this.firstName['b'] = new BarcodeCharacter('b', 98, new byte[]{4, 1, 1, 3, 1, 1});
            this.firstName['c'] = new BarcodeCharacter('c', 99, new byte[]{1, 1, 3, 1, 4, 1});
            // The remaining keys are not digit pairs, and their values do not follow their char
            // codes, so they can only be read through the table.
            this.firstName['ð'] = new BarcodeCharacter('ð', 102, new byte[]{4, 1, 1, 1, 3, 1});
            this.firstName['ú'] = new BarcodeCharacter('ú', 101, new byte[]{3, 1, 1, 1, 4, 1});
            this.firstName['û'] = new BarcodeCharacter('û', 100, new byte[]{1, 1, 4, 1, 3, 1});
            this.firstName['þ'] = new BarcodeCharacter('þ', 105, new byte[]{2, 1, 1, 2, 3, 2});
            // 'ÿ' is the one entry with value -1 and seven widths instead of six; no total taken
            // modulo 103 can equal -1.
            this.firstName['ÿ'] = new BarcodeCharacter('ÿ', -1, new byte[]{2, 3, 3, 1, 1, 1, 2});
        }

        /// <summary>
        /// Returns one check symbol, or null when checksums are disabled; the sum starts at the
        /// start symbol's value and adds each packed value times its 1-based position.
        /// </summary>
        protected internal override char[] GetCheckSumSymbols()
        {
            if (this.enableCheckSum)
            {
                BarcodeCharacter symbolInfo = this.firstName[this.startSymbol];
                int sum = symbolInfo.Data;
                // The keys are those that GetDataToEncode emits, so the weights follow the
                // encoded pairs and FNC1 characters.
                string pairs = this.GetDataToEncode(this.GetDataForChecksum());

                int i;
                // Each pair value, or FNC1 (102), is weighted by its 1-based position. For "1234":
                // 105 + 12*1 + 34*2 = 185, and 185 % 103 = 82.
                for (i = 0; i < pairs.Length; i++)
                {
                    // The value is read from the table rather than from the char code, which is
                    // how an FNC1 counts as 102.
                    symbolInfo = this.firstName[pairs[i]];
                    // A packed char with no entry adds nothing but still takes up a position, so
                    // the weights after it are not shifted.
                    if (symbolInfo != null)
                    {
                        sum = sum + symbolInfo.Data * (i + 1);
                    }
                }

                // For an odd count, "123" packs to 1 and 23, giving 105 + 1*1 + 23*2 = 152, and
                // 152 % 103 = 49. An empty string packs to nothing and leaves 105 % 103 = 2.
                sum = sum % 103;
                char checkSymbol = this.GetSymbolByValue(sum);

                return new[] {checkSymbol};
            }

            // Null, not an empty array, stands for no check symbol, so callers have to test for
            // null.
            return null;
        }

        /// <summary>
        /// The check symbol of a symbol whose data follows an FNC1 (GS1-128): the start value and the
        /// FNC1 count once each, the digit pairs after them by their position from 2 on, modulo 103.
        /// </summary>
        internal char GetFnc1CheckSymbol(string digits)
        {
            // Packs the digits exactly as the data is encoded, so the weights follow the packed
            // values.
            string pairs = this.GetDataToEncode(digits);
            // The start value (105) and FNC1's value (102) are each added once, without a position
            // weight; '\xF0' is the same key as 'ð'.
            int sum = this.firstName[this.startSymbol].Data + this.firstName['\xF0'].Data;
            for (int i = 0; i < pairs.Length; i++)
            {
                // The packed char's code is used directly as its value, which matches the table
                // value for pairs 0 to 99. The first pair gets weight 2 because FNC1 holds
                // position 1.
                sum += pairs[i] * (i + 2);
            }

            // For "1234": 105 + 102 + 12*2 + 34*3 = 333, and 333 % 103 = 24.
            return this.GetSymbolByValue(sum % 103);
        }

        /// <summary>
        /// Override this to checksum something other than the raw data. It must stay a string of
        /// digits and FNC1 ('ð') characters, because the checksum encodes it as the data.
        /// </summary>
        protected internal virtual string GetDataForChecksum()
        {
            return this.data;
        }

        /// <summary>
        /// Packs the digits two per char. An odd count of digits before, between or after FNC1
        /// ('ð') characters gets a leading "0", so "123" becomes the chars with codes 1 and 23.
        /// FNC1 stays a char of its own, keyed by itself.
        /// </summary>
        protected override string GetDataToEncode(string originalData)
        {
            var sb = new StringBuilder();
            // Splits at each FNC1, puts "0" in front of every run of odd length and joins the runs
            // back, so each run packs into whole pairs. Empty runs, as before a leading FNC1 or
            // between two adjacent ones, stay empty.
            string digits = String.Join("ð", Array.ConvertAll(originalData.Split('ð'), run => run.Length % 2 == 1 ? "0" + run : run));

            // The index moves one place past an FNC1 and two past a digit pair. After the padding
            // every run has even length, so a pair never straddles an FNC1 or the end.
            for (int i = 0; i < digits.Length; i = i + (digits[i] == 'ð' ? 1 : 2))
            {
                // For "ð123ð45" the padded string is "ð0123ð45", which yields ð, 1, 23, ð and 45.
                // A pair such as "07" parses to 7, and an empty input gives an empty result.
                char symbol = digits[i] == 'ð' ? 'ð' : (char)Int32.Parse(digits.Substring(i, 2));
                sb.Append(symbol);
            }

            return sb.ToString();
        }
    }
}
