using System.Collections.Generic;
using System.Text;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Extended Code 39 lets the basic symbol set carry all 128 ASCII characters. It does this by
    /// swapping each character for a one- or two-symbol sequence before the base class encodes it.
    /// </summary>
    public class PdfCode39ExtendedBarcode : PdfCode39Barcode
    {
        private Dictionary<char, char[]> colorAvailable;

        public PdfCode39ExtendedBarcode()
        {
        }

        public PdfCode39ExtendedBarcode(string data) : base(data)
        {
        }

        protected override void Initialize()
        {
            // The base call runs before allowedSymbols is assigned below. Whatever the base sets
            // on that field is therefore replaced by the extended set, not the other way round.
            base.Initialize();
            // All 128 characters from '\x0000' through '\x007F' are listed in ascending order.
            // Every character here must have a matching key in colorAvailable, or GetDataToEncode
            // throws when it meets that character.
            allowedSymbols = "\x0000\x0001\x0002\x0003\x0004\x0005\x0006\x0007\b\t\n\v\f\r\x000E\x000F\x0010\x0011\x0012\x0013\x0014\x0015\x0016\x0017\x0018\x0019\x001A\x001B\x001C\x001D\x001E\x001F !\"#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\\]^_`abcdefghijklmnopqrstuvwxyz{|}~\x007F";
            // Maps each input character to the symbols written in its place. The table is rebuilt
            // on every Initialize call, so each instance owns its own copy.
            colorAvailable = new Dictionary<char, char[]>();
            // Control characters use a '$' or '%' prefix. '\x0001' to '\x001A' take '$' plus 'A'
            // to 'Z' in order, so '\x0005' becomes "$E". '\x0000' is the odd one and takes "%U".
            colorAvailable['\x0000'] = new char[]
            {
                '%',
                'U'
            };
            colorAvailable['\x0001'] = new char[]
            {
                '$',
                'A'
            };
            colorAvailable['\x0002'] = new char[]
            {
                '$',
                'B'
            };
            colorAvailable['\x0003'] = new char[]
            {
                '$',
                'C'
            };
            colorAvailable['\x0004'] = new char[]
            {
                '$',
                'D'
            };
            colorAvailable['\x0005'] = new char[]
            {
                '$',
                'E'
            };
            colorAvailable['\x0006'] = new char[]
            {
                '$',
                'F'
            };
            colorAvailable['\x0007'] = new char[]
            {
                '$',
                'G'
            };
            colorAvailable['\x0008'] = new char[]
            {
                '$',
                'H'
            };
            colorAvailable['\x0009'] = new char[]
            {
                '$',
                'I'
            };
            colorAvailable['\x000A'] = new char[]
            {
                '$',
                'J'
            };
            colorAvailable['\x000B'] = new char[]
            {
                '$',
                'K'
            };
            colorAvailable['\x000C'] = new char[]
            {
                '$',
                'L'
            };
            colorAvailable['\x000D'] = new char[]
            {
                '$',
                'M'
            };
            colorAvailable['\x000E'] = new char[]
            {
                '$',
                'N'
            };
            colorAvailable['\x000F'] = new char[]
            {
                '$',
                'O'
            };
            colorAvailable['\x0010'] = new char[]
            {
                '$',
                'P'
            };
            colorAvailable['\x0011'] = new char[]
            {
                '$',
                'Q'
            };
            colorAvailable['\x0012'] = new char[]
            {
                '$',
                'R'
            };
            colorAvailable['\x0013'] = new char[]
            {
                '$',
                'S'
            };
            colorAvailable['\x0014'] = new char[]
            {
                '$',
                'T'
            };
            colorAvailable['\x0015'] = new char[]
            {
                '$',
                'U'
            };
            colorAvailable['\x0016'] = new char[]
            {
                '$',
                'V'
            };
            colorAvailable['\x0017'] = new char[]
            {
                '$',
                'W'
            };
            colorAvailable['\x0018'] = new char[]
            {
                '$',
                'X'
            };
            colorAvailable['\x0019'] = new char[]
            {
                '$',
                'Y'
            };
            colorAvailable['\x001A'] = new char[]
            {
                '$',
                'Z'
            };
            // '\x001B' to '\x001F' continue the '%' series with 'A' to 'E', ahead of the
            // punctuation ranges that use '%' further down.
            colorAvailable['\x001B'] = new char[]
            {
                '%',
                'A'
            };
            colorAvailable['\x001C'] = new char[]
            {
                '%',
                'B'
            };
            colorAvailable['\x001D'] = new char[]
            {
                '%',
                'C'
            };
            colorAvailable['\x001E'] = new char[]
            {
                '%',
                'D'
            };
            colorAvailable['\x001F'] = new char[]
            {
                '%',
                'E'
            };
            // Space is a native Code 39 symbol, so it maps to itself with no prefix.
            colorAvailable[' '] = new char[]
            {
                ' '
            };
            // '!' to '/' take a '/' prefix plus 'A' to 'O' in order. This includes '$', '%' and
            // '/', which are themselves prefixes and so cannot stand alone.
            colorAvailable['!'] = new char[]
            {
                '/',
                'A'
            };
            colorAvailable['"'] = new char[]
            {
                '/',
                'B'
            };
            colorAvailable['#'] = new char[]
            {
                '/',
                'C'
            };
            colorAvailable['$'] = new char[]
            {
                '/',
                'D'
            };
            colorAvailable['%'] = new char[]
            {
                '/',
                'E'
            };
            colorAvailable['&'] = new char[]
            {
                '/',
                'F'
            };
            colorAvailable['\''] = new char[]
            {
                '/',
                'G'
            };
            colorAvailable['('] = new char[]
            {
                '/',
                'H'
            };
            colorAvailable[')'] = new char[]
            {
                '/',
                'I'
            };
            colorAvailable['*'] = new char[]
            {
                '/',
                'J'
            };
            colorAvailable['+'] = new char[]
            {
                '/',
                'K'
            };
            colorAvailable[','] = new char[]
            {
                '/',
                'L'
            };
            colorAvailable['-'] = new char[]
            {
                '/',
                'M'
            };
            colorAvailable['.'] = new char[]
            {
                '/',
                'N'
            };
            colorAvailable['/'] = new char[]
            {
                '/',
                'O'
            };
            // Digits are native symbols and map to themselves.
            colorAvailable['0'] = new char[]
            {
                '0'
            };
            colorAvailable['1'] = new char[]
            {
                '1'
            };
            colorAvailable['2'] = new char[]
            {
                '2'
            };
            colorAvailable['3'] = new char[]
            {
                '3'
            };
            colorAvailable['4'] = new char[]
            {
                '4'
            };
            colorAvailable['5'] = new char[]
            {
                '5'
            };
            colorAvailable['6'] = new char[]
            {
                '6'
            };
            colorAvailable['7'] = new char[]
            {
                '7'
            };
            colorAvailable['8'] = new char[]
            {
                '8'
            };
            colorAvailable['9'] = new char[]
            {
                '9'
            };
            // ':' breaks the run and takes "/Z". The next characters, ';' to '?', take '%' plus
            // 'F' to 'J'.
            colorAvailable[':'] = new char[]
            {
                '/',
                'Z'
            };
            colorAvailable[';'] = new char[]
            {
                '%',
                'F'
            };
            colorAvailable['<'] = new char[]
            {
                '%',
                'G'
            };
            colorAvailable['='] = new char[]
            {
                '%',
                'H'
            };
            colorAvailable['>'] = new char[]
            {
                '%',
                'I'
            };
            colorAvailable['?'] = new char[]
            {
                '%',
                'J'
            };
            // '@' and '`' (below) take "%V" and "%W", outside the surrounding ranges.
            colorAvailable['@'] = new char[]
            {
                '%',
                'V'
            };
            // Capital letters are native symbols, so each is a single symbol.
            colorAvailable['A'] = new char[]
            {
                'A'
            };
            colorAvailable['B'] = new char[]
            {
                'B'
            };
            colorAvailable['C'] = new char[]
            {
                'C'
            };
            colorAvailable['D'] = new char[]
            {
                'D'
            };
            colorAvailable['E'] = new char[]
            {
                'E'
            };
            colorAvailable['F'] = new char[]
            {
                'F'
            };
            colorAvailable['G'] = new char[]
            {
                'G'
            };
            colorAvailable['H'] = new char[]
            {
                'H'
            };
            colorAvailable['I'] = new char[]
            {
                'I'
            };
            colorAvailable['J'] = new char[]
            {
                'J'
            };
            colorAvailable['K'] = new char[]
            {
                'K'
            };
            colorAvailable['L'] = new char[]
            {
                'L'
            };
            colorAvailable['M'] = new char[]
            {
                'M'
            };
            colorAvailable['N'] = new char[]
            {
                'N'
            };
            colorAvailable['O'] = new char[]
            {
                'O'
            };
            colorAvailable['P'] = new char[]
            {
                'P'
            };
            colorAvailable['Q'] = new char[]
            {
                'Q'
            };
            colorAvailable['R'] = new char[]
            {
                'R'
            };
            colorAvailable['S'] = new char[]
            {
                'S'
            };
            colorAvailable['T'] = new char[]
            {
                'T'
            };
            colorAvailable['U'] = new char[]
            {
                'U'
            };
            colorAvailable['V'] = new char[]
            {
                'V'
            };
            colorAvailable['W'] = new char[]
            {
                'W'
            };
            colorAvailable['X'] = new char[]
            {
                'X'
            };
            colorAvailable['Y'] = new char[]
            {
                'Y'
            };
            colorAvailable['Z'] = new char[]
            {
                'Z'
            };
            // '[' to '_' take '%' plus 'K' to 'O'.
            colorAvailable['['] = new char[]
            {
                '%',
                'K'
            };
            colorAvailable['\\'] = new char[]
            {
                '%',
                'L'
            };
            colorAvailable[']'] = new char[]
            {
                '%',
                'M'
            };
            colorAvailable['^'] = new char[]
            {
                '%',
                'N'
            };
            colorAvailable['_'] = new char[]
            {
                '%',
                'O'
            };
            colorAvailable['`'] = new char[]
            {
                '%',
                'W'
            };
            // Lower-case letters take a '+' prefix plus the matching capital, so 'a' becomes "+A"
            // and 'z' becomes "+Z".
            colorAvailable['a'] = new char[]
            {
                '+',
                'A'
            };
            colorAvailable['b'] = new char[]
            {
                '+',
                'B'
            };
            colorAvailable['c'] = new char[]
            {
                '+',
                'C'
            };
            colorAvailable['d'] = new char[]
            {
                '+',
                'D'
            };
            colorAvailable['e'] = new char[]
            {
                '+',
                'E'
            };
            colorAvailable['f'] = new char[]
            {
                '+',
                'F'
            };
            colorAvailable['g'] = new char[]
            {
                '+',
                'G'
            };
            colorAvailable['h'] = new char[]
            {
                '+',
                'H'
            };
            colorAvailable['i'] = new char[]
            {
                '+',
                'I'
            };
            colorAvailable['j'] = new char[]
            {
                '+',
                'J'
            };
            colorAvailable['k'] = new char[]
            {
                '+',
                'K'
            };
            colorAvailable['l'] = new char[]
            {
                '+',
                'L'
            };
            colorAvailable['m'] = new char[]
            {
                '+',
                'M'
            };
            colorAvailable['n'] = new char[]
            {
                '+',
                'N'
            };
            colorAvailable['o'] = new char[]
            {
                '+',
                'O'
            };
            colorAvailable['p'] = new char[]
            {
                '+',
                'P'
            };
            colorAvailable['q'] = new char[]
            {
                '+',
                'Q'
            };
            colorAvailable['r'] = new char[]
            {
                '+',
                'R'
            };
            colorAvailable['s'] = new char[]
            {
                '+',
                'S'
            };
            colorAvailable['t'] = new char[]
            {
                '+',
                'T'
            };
            colorAvailable['u'] = new char[]
            {
                '+',
                'U'
            };
            colorAvailable['v'] = new char[]
            {
                '+',
                'V'
            };
            colorAvailable['w'] = new char[]
            {
                '+',
                'W'
            };
            colorAvailable['x'] = new char[]
            {
                '+',
                'X'
            };
            colorAvailable['y'] = new char[]
            {
                '+',
                'Y'
            };
            colorAvailable['z'] = new char[]
            {
                '+',
                'Z'
            };
            // '{' to '\x007F' take '%' plus 'P' to 'T', which closes the 128-character table.
            colorAvailable['{'] = new char[]
            {
                '%',
                'P'
            };
            colorAvailable['|'] = new char[]
            {
                '%',
                'Q'
            };
            colorAvailable['}'] = new char[]
            {
                '%',
                'R'
            };
            colorAvailable['~'] = new char[]
            {
                '%',
                'S'
            };
            colorAvailable['\x007F'] = new char[]
            {
                '%',
                'T'
            };
        }

        /// <summary>
        /// Rewrites the caller's text into the basic Code 39 symbols that the base class draws.
        /// Every result character is one of the base alphabet's symbols, or one of the prefixes
        /// '$', '%', '/' and '+'.
        /// </summary>
        protected override string GetDataToEncode(string originalData)
        {
            StringBuilder sb = new StringBuilder();
            // The output is built one input character at a time, in order, so the symbols stay in
            // the same order as the text. A null originalData throws on Length. An empty string
            // gives an empty result.
            for (int i = 0; i < originalData.Length; i++)
            {
                // The Dictionary indexer throws KeyNotFoundException for any character without an
                // entry, so text holding characters above '\x007F' fails here instead of being
                // skipped. Every character in allowedSymbols has an entry, so input limited to
                // that set always finds a sequence.
                char[] symbols = colorAvailable[originalData[i]];
                if (symbols != null)
                {
                    // Each sequence is one or two symbols long, so the encoded string is between
                    // one and two times the input length. For example, "Ab" becomes "A+B": 'A'
                    // stays as is and 'b' becomes "+B", giving 3 symbols for 2 characters.
                    for (int j = 0; j < symbols.Length; j++)
                    {
                        sb.Append(symbols[j]);
                    }
                }
            }
            return sb.ToString();
        }
    }
}
