/*
 * Turns text made of the 128 characters from '\x0000' through '\x007F' into a longer string that
 * uses only uppercase letters, digits, space and the four prefix characters $, %, / and +.
 * Initialize first runs the base setup, then widens allowedSymbols and builds a lookup table from
 * each input character to one or two output characters. GetDataToEncode then walks the input in
 * order and concatenates the table entries, so "Ab" becomes "A+B". The table is instance state
 * filled only by Initialize, so every call to GetDataToEncode relies on Initialize having run
 * first on the same object.
 */
using System.Collections.Generic;
using System.Text;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Extends PdfCode39Barcode by overriding only Initialize and GetDataToEncode. Everything else
    /// about the barcode comes from the base class.
    /// </summary>
    public class PdfCode39ExtendedBarcode : PdfCode39Barcode
    {
        /// <summary>
        /// Maps each character from '\x0000' to '\x007F' to its replacement, which is one character
        /// for space, digits and uppercase letters and two characters for everything else. It stays
        /// null until Initialize runs, and each Initialize call replaces it with a new dictionary.
        /// </summary>
        private Dictionary<char, char[]> symbolSequences;

        public PdfCode39ExtendedBarcode()
        {
        }

        /// <summary>
        /// Hands data to the base constructor unchanged; this class adds no work at construction
        /// beyond what the base does.
        /// </summary>
        public PdfCode39ExtendedBarcode(string data) : base(data)
        {
        }

        /// <summary>
        /// Overrides the base setup: the base work runs first, and then this class's character set
        /// and lookup table replace or add to it.
        /// </summary>
        protected override void Initialize()
        {
            // Runs before the assignments below, so if base.Initialize also sets allowedSymbols,
            // the extended value written next is the one left when this method returns.
            base.Initialize();
            // All 128 characters from '\x0000' through '\x007F' are listed in ascending order.
            // Every character here must have a matching key in symbolSequences, or GetDataToEncode
            // throws when it meets that character.
            allowedSymbols = "\x0000\x0001\x0002\x0003\x0004\x0005\x0006\x0007\b\t\n\v\f\r\x000E\x000F\x0010\x0011\x0012\x0013\x0014\x0015\x0016\x0017\x0018\x0019\x001A\x001B\x001C\x001D\x001E\x001F !\"#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\\]^_`abcdefghijklmnopqrstuvwxyz{|}~\x007F";
            // A fresh dictionary on each call, so calling Initialize again rebuilds the table
            // instead of adding duplicate keys. Because the indexer assigns, repeating a key would
            // just overwrite it without an error.
            symbolSequences = new Dictionary<char, char[]>();
            // '\x0000' is the one control character that takes the % prefix; the others from
            // '\x0001' onward use $.
            symbolSequences['\x0000'] = new char[]
            {
                '%',
                'U'
            };
            // '\x0001' through '\x001A' follow one pattern: the character with value n becomes '$'
            // plus the n-th letter. So '\x0001' becomes "$A", '\x0009' (tab) becomes "$I" and
            // '\x000A' (line feed) becomes "$J".
            symbolSequences['\x0001'] = new char[]
            {
                '$',
                'A'
            };
            symbolSequences['\x0002'] = new char[]
            {
                '$',
                'B'
            };
            symbolSequences['\x0003'] = new char[]
            {
                '$',
                'C'
            };
            symbolSequences['\x0004'] = new char[]
            {
                '$',
                'D'
            };
            symbolSequences['\x0005'] = new char[]
            {
                '$',
                'E'
            };
            symbolSequences['\x0006'] = new char[]
            {
                '$',
                'F'
            };
            symbolSequences['\x0007'] = new char[]
            {
                '$',
                'G'
            };
            // '\x0008' is the backspace written as '\b' in allowedSymbols; it continues the $ run
            // as "$H".
            symbolSequences['\x0008'] = new char[]
            {
                '$',
                'H'
            };
            symbolSequences['\x0009'] = new char[]
            {
                '$',
                'I'
            };
            symbolSequences['\x000A'] = new char[]
            {
                '$',
                'J'
            };
            symbolSequences['\x000B'] = new char[]
            {
                '$',
                'K'
            };
            symbolSequences['\x000C'] = new char[]
            {
                '$',
                'L'
            };
            symbolSequences['\x000D'] = new char[]
            {
                '$',
                'M'
            };
            symbolSequences['\x000E'] = new char[]
            {
                '$',
                'N'
            };
            symbolSequences['\x000F'] = new char[]
            {
                '$',
                'O'
            };
            symbolSequences['\x0010'] = new char[]
            {
                '$',
                'P'
            };
            symbolSequences['\x0011'] = new char[]
            {
                '$',
                'Q'
            };
            symbolSequences['\x0012'] = new char[]
            {
                '$',
                'R'
            };
            symbolSequences['\x0013'] = new char[]
            {
                '$',
                'S'
            };
            symbolSequences['\x0014'] = new char[]
            {
                '$',
                'T'
            };
            symbolSequences['\x0015'] = new char[]
            {
                '$',
                'U'
            };
            symbolSequences['\x0016'] = new char[]
            {
                '$',
                'V'
            };
            symbolSequences['\x0017'] = new char[]
            {
                '$',
                'W'
            };
            symbolSequences['\x0018'] = new char[]
            {
                '$',
                'X'
            };
            symbolSequences['\x0019'] = new char[]
            {
                '$',
                'Y'
            };
            // '\x001A' is the last $ entry, ending the run at 'Z'. The remaining control
            // characters switch to the % prefix.
            symbolSequences['\x001A'] = new char[]
            {
                '$',
                'Z'
            };
            // '\x001B' through '\x001F' become "%A" through "%E", so the letter steps up by one
            // with each character.
            symbolSequences['\x001B'] = new char[]
            {
                '%',
                'A'
            };
            symbolSequences['\x001C'] = new char[]
            {
                '%',
                'B'
            };
            symbolSequences['\x001D'] = new char[]
            {
                '%',
                'C'
            };
            symbolSequences['\x001E'] = new char[]
            {
                '%',
                'D'
            };
            symbolSequences['\x001F'] = new char[]
            {
                '%',
                'E'
            };
            // Space needs no prefix and maps to itself, so it costs one output character.
            symbolSequences[' '] = new char[]
            {
                ' '
            };
            // The punctuation run '!' through '/' becomes "/A" through "/O", following character
            // order. For example '-' is the thirteenth character of that run and becomes "/M".
            symbolSequences['!'] = new char[]
            {
                '/',
                'A'
            };
            symbolSequences['"'] = new char[]
            {
                '/',
                'B'
            };
            symbolSequences['#'] = new char[]
            {
                '/',
                'C'
            };
            // The prefix characters are escaped too when they appear in the input, so a literal
            // '$' becomes "/D" and input "$5" encodes as "/D5". This keeps an input character from
            // being read as a prefix.
            symbolSequences['$'] = new char[]
            {
                '/',
                'D'
            };
            symbolSequences['%'] = new char[]
            {
                '/',
                'E'
            };
            symbolSequences['&'] = new char[]
            {
                '/',
                'F'
            };
            symbolSequences['\''] = new char[]
            {
                '/',
                'G'
            };
            symbolSequences['('] = new char[]
            {
                '/',
                'H'
            };
            symbolSequences[')'] = new char[]
            {
                '/',
                'I'
            };
            symbolSequences['*'] = new char[]
            {
                '/',
                'J'
            };
            symbolSequences['+'] = new char[]
            {
                '/',
                'K'
            };
            symbolSequences[','] = new char[]
            {
                '/',
                'L'
            };
            symbolSequences['-'] = new char[]
            {
                '/',
                'M'
            };
            symbolSequences['.'] = new char[]
            {
                '/',
                'N'
            };
            symbolSequences['/'] = new char[]
            {
                '/',
                'O'
            };
            // Digits '0' through '9' map to themselves, so all-digit input comes out unchanged and
            // keeps its length.
            symbolSequences['0'] = new char[]
            {
                '0'
            };
            symbolSequences['1'] = new char[]
            {
                '1'
            };
            symbolSequences['2'] = new char[]
            {
                '2'
            };
            symbolSequences['3'] = new char[]
            {
                '3'
            };
            symbolSequences['4'] = new char[]
            {
                '4'
            };
            symbolSequences['5'] = new char[]
            {
                '5'
            };
            symbolSequences['6'] = new char[]
            {
                '6'
            };
            symbolSequences['7'] = new char[]
            {
                '7'
            };
            symbolSequences['8'] = new char[]
            {
                '8'
            };
            symbolSequences['9'] = new char[]
            {
                '9'
            };
            // ':' goes with the / group as "/Z". It skips "/P" through "/Y", which no entry in
            // this table uses.
            symbolSequences[':'] = new char[]
            {
                '/',
                'Z'
            };
            // ';' through '?' become "%F" through "%J", carrying on the % letters after "%E" used
            // by '\x001F'.
            symbolSequences[';'] = new char[]
            {
                '%',
                'F'
            };
            symbolSequences['<'] = new char[]
            {
                '%',
                'G'
            };
            symbolSequences['='] = new char[]
            {
                '%',
                'H'
            };
            symbolSequences['>'] = new char[]
            {
                '%',
                'I'
            };
            symbolSequences['?'] = new char[]
            {
                '%',
                'J'
            };
            // '@' becomes "%V" and '`' becomes "%W". They sit apart from the neighbouring % runs
            // in the letter sequence.
            symbolSequences['@'] = new char[]
            {
                '%',
                'V'
            };
            // Uppercase 'A' through 'Z' map to themselves, so "ABC" encodes as "ABC".
            symbolSequences['A'] = new char[]
            {
                'A'
            };
            symbolSequences['B'] = new char[]
            {
                'B'
            };
            symbolSequences['C'] = new char[]
            {
                'C'
            };
            symbolSequences['D'] = new char[]
            {
                'D'
            };
            symbolSequences['E'] = new char[]
            {
                'E'
            };
            symbolSequences['F'] = new char[]
            {
                'F'
            };
            symbolSequences['G'] = new char[]
            {
                'G'
            };
            symbolSequences['H'] = new char[]
            {
                'H'
            };
            symbolSequences['I'] = new char[]
            {
                'I'
            };
            symbolSequences['J'] = new char[]
            {
                'J'
            };
            symbolSequences['K'] = new char[]
            {
                'K'
            };
            symbolSequences['L'] = new char[]
            {
                'L'
            };
            symbolSequences['M'] = new char[]
            {
                'M'
            };
            symbolSequences['N'] = new char[]
            {
                'N'
            };
            symbolSequences['O'] = new char[]
            {
                'O'
            };
            symbolSequences['P'] = new char[]
            {
                'P'
            };
            symbolSequences['Q'] = new char[]
            {
                'Q'
            };
            symbolSequences['R'] = new char[]
            {
                'R'
            };
            symbolSequences['S'] = new char[]
            {
                'S'
            };
            symbolSequences['T'] = new char[]
            {
                'T'
            };
            symbolSequences['U'] = new char[]
            {
                'U'
            };
            symbolSequences['V'] = new char[]
            {
                'V'
            };
            symbolSequences['W'] = new char[]
            {
                'W'
            };
            symbolSequences['X'] = new char[]
            {
                'X'
            };
            symbolSequences['Y'] = new char[]
            {
                'Y'
            };
            symbolSequences['Z'] = new char[]
            {
                'Z'
            };
            // '[' through '_' become "%K" through "%O", taking up the % letters just after the ';'
            // to '?' run.
            symbolSequences['['] = new char[]
            {
                '%',
                'K'
            };
            symbolSequences['\\'] = new char[]
            {
                '%',
                'L'
            };
            symbolSequences[']'] = new char[]
            {
                '%',
                'M'
            };
            symbolSequences['^'] = new char[]
            {
                '%',
                'N'
            };
            symbolSequences['_'] = new char[]
            {
                '%',
                'O'
            };
            // '`' takes "%W", which is out of letter order with the runs on either side of it.
            symbolSequences['`'] = new char[]
            {
                '%',
                'W'
            };
            // Lowercase 'a' through 'z' become '+' followed by the matching uppercase letter. For
            // example "az" encodes as "+A+Z", which is four output characters for two input
            // characters.
            symbolSequences['a'] = new char[]
            {
                '+',
                'A'
            };
            symbolSequences['b'] = new char[]
            {
                '+',
                'B'
            };
            symbolSequences['c'] = new char[]
            {
                '+',
                'C'
            };
            symbolSequences['d'] = new char[]
            {
                '+',
                'D'
            };
            symbolSequences['e'] = new char[]
            {
                '+',
                'E'
            };
            symbolSequences['f'] = new char[]
            {
                '+',
                'F'
            };
            symbolSequences['g'] = new char[]
            {
                '+',
                'G'
            };
            symbolSequences['h'] = new char[]
            {
                '+',
                'H'
            };
            symbolSequences['i'] = new char[]
            {
                '+',
                'I'
            };
            symbolSequences['j'] = new char[]
            {
                '+',
                'J'
            };
            symbolSequences['k'] = new char[]
            {
                '+',
                'K'
            };
            symbolSequences['l'] = new char[]
            {
                '+',
                'L'
            };
            symbolSequences['m'] = new char[]
            {
                '+',
                'M'
            };
            symbolSequences['n'] = new char[]
            {
                '+',
                'N'
            };
            symbolSequences['o'] = new char[]
            {
                '+',
                'O'
            };
            symbolSequences['p'] = new char[]
            {
                '+',
                'P'
            };
            symbolSequences['q'] = new char[]
            {
                '+',
                'Q'
            };
            symbolSequences['r'] = new char[]
            {
                '+',
                'R'
            };
            symbolSequences['s'] = new char[]
            {
                '+',
                'S'
            };
            symbolSequences['t'] = new char[]
            {
                '+',
                'T'
            };
            symbolSequences['u'] = new char[]
            {
                '+',
                'U'
            };
            symbolSequences['v'] = new char[]
            {
                '+',
                'V'
            };
            symbolSequences['w'] = new char[]
            {
                '+',
                'W'
            };
            symbolSequences['x'] = new char[]
            {
                '+',
                'X'
            };
            symbolSequences['y'] = new char[]
            {
                '+',
                'Y'
            };
            symbolSequences['z'] = new char[]
            {
                '+',
                'Z'
            };
            // '{' through '~' become "%P" through "%S", continuing after "%O" used by '_'.
            symbolSequences['{'] = new char[]
            {
                '%',
                'P'
            };
            symbolSequences['|'] = new char[]
            {
                '%',
                'Q'
            };
            symbolSequences['}'] = new char[]
            {
                '%',
                'R'
            };
            symbolSequences['~'] = new char[]
            {
                '%',
                'S'
            };
            // '\x007F' becomes "%T", the last entry; this gives 128 keys in all, one for each
            // character listed in allowedSymbols.
            symbolSequences['\x007F'] = new char[]
            {
                '%',
                'T'
            };
        }

        /// <summary>
        /// Expands each input character into its table entry and keeps the input order. The result
        /// is between originalData.Length and twice that long. An empty string returns an empty
        /// string, and a null originalData throws when its Length is read.
        /// </summary>
        protected override string GetDataToEncode(string originalData)
        {
            // Builds the output in one buffer instead of joining strings inside the loop.
            StringBuilder sb = new StringBuilder();
            // Works one UTF-16 char at a time. Any char above '\x007F', including each half of a
            // surrogate pair, has no key in the table.
            for (int i = 0; i < originalData.Length; i++)
            {
                // The dictionary indexer throws KeyNotFoundException for a character that has no
                // key. Input is therefore limited to '\x0000' through '\x007F', and nothing is
                // dropped or replaced without notice.
                char[] symbols = symbolSequences[originalData[i]];
                if (symbols != null)
                {
                    // Appends the one or two replacement characters in array order, so the prefix
                    // always comes before its letter. For example 'c' appends '+' and then 'C'.
                    for (int j = 0; j < symbols.Length; j++)
                    {
                        sb.Append(symbols[j]);
                    }
                }
            }
            // Returns the expanded text, which uses only uppercase letters, digits, space and the
            // characters $, %, / and +. Tracing "Hi!" gives 'H' to "H", 'i' to "+I" and '!' to
            // "/A", so the result is "H+I/A".
            return sb.ToString();
        }
    }
}
