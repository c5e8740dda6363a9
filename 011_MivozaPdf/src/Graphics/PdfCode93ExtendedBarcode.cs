/*
 * Extends a Code 93 barcode to every character from 0 to 127 by rewriting each input character as
 * one or two symbols before encoding. Initialize runs the base setup first, then widens the
 * allowed symbols and fills a lookup table. GetDataToEncode walks the input and joins each
 * character's table entry. The table is built only in Initialize, so Initialize must have run
 * before GetDataToEncode is called.
 */
using System.Collections.Generic;
using System.Text;

namespace Mivoza.Pdf.Graphics
{
    public class PdfCode93ExtendedBarcode : PdfCode93Barcode
    {
        /// <summary>
        /// Maps each character from 0 to 127 to its one or two replacement symbols; Initialize is
        /// the only place that fills it.
        /// </summary>
        private Dictionary<char, char[]> extendedEncodings;

        public PdfCode93ExtendedBarcode()
            : base()
        {
        }

        public PdfCode93ExtendedBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            base.Initialize();

            this.allowedSymbols = "\0\u0001\u0002\u0003\u0004\u0005\u0006\u0007\u0008\t\n\u000B\u000C\r\u000E\u000F\u0010\u0011\u0012\u0013\u0014\u0015\u0016\u0017\u0018\u0019\u001A\u001B\u001C\u001D\u001E\u001F !\"#$%&'()*+,-./0123456789:;<=>?@ABCDEFGHIJKLMNOPQRSTUVWXYZ[\\]^_`abcdefghijklmnopqrstuvwxyz{|}~\u007F";

            this.extendedEncodings = new Dictionary<char, char[]>();

            this.extendedEncodings[(char)0] = new char[] { 'ü', 'U' };
            // Control characters 1 to 26 become 'û' plus a letter; for example, 1 gives 'û','A'
            // and 26 gives 'û','Z'.
            for (int i = 1; i <= 26; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { 'û', (char)('A' + i - 1) };
            }
            for (int i = 27; i <= 31; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { 'ü', (char)('A' + i - 27) };
            }
            this.extendedEncodings[(char)32] = new char[] { ' ' };
            for (int i = 33; i <= 47; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { 'ý', (char)('A' + i - 33) };
            }
            for (int i = 48; i <= 57; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { (char)i };
            }
            this.extendedEncodings[(char)58] = new char[] { 'ý', 'Z' };
            // The letter is offset from 'F', so ';' (59) gives 'ü','F' and '?' (63) gives 'ü','J'.
            for (int i = 59; i <= 63; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { 'ü', (char)('F' + i - 59) };
            }
            this.extendedEncodings[(char)64] = new char[] { 'ü', 'V' };
            for (int i = 65; i <= 90; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { (char)i };
            }
            for (int i = 91; i <= 95; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { 'ü', (char)('K' + i - 91) };
            }
            this.extendedEncodings[(char)96] = new char[] { 'ü', 'W' };
            // Lowercase letters become 'þ' plus the matching uppercase letter; for example, 'a'
            // (97) gives 'þ','A'.
            for (int i = 97; i <= 122; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { 'þ', (char)('A' + i - 97) };
            }
            for (int i = 123; i <= 127; i++)
            {
                this.extendedEncodings[(char)i] = new char[] { 'ü', (char)('P' + i - 123) };
            }
        }

        protected override string GetDataToEncode(string originalData)
        {
            StringBuilder result = new StringBuilder();
            // Each input character adds one or two symbols; for example, "a1" becomes 'þ','A','1'.
            for (int i = 0; i < originalData.Length; i++)
            {
                // A character above 127 is not a key, so the dictionary indexer throws
                // KeyNotFoundException.
                char[] encoding = this.extendedEncodings[originalData[i]];
                if (encoding != null)
                {
                    for (int j = 0; j < encoding.Length; j++)
                    {
                        result.Append(encoding[j]);
                    }
                }
            }
            return result.ToString();
        }
    }
}
