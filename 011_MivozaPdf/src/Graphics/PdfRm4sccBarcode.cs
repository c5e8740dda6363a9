/*
 * Configures the RM4SCC postal symbology on PdfPostalBarcode. Initialize runs the base setup, sets
 * '(' and ')' as start and stop, allows digits and upper-case letters, builds checkSumTable and
 * fills firstName with one PostalBarcodeCharacter per symbol. Each data character's Data value
 * packs a row into its high byte and a column into its low byte, each from 0 to 5.
 * GetCheckSumSymbols sums these rows and columns over the data, reduces both modulo 6 and reads
 * the check character from checkSumTable; it returns null when enableCheckSum is off. Initialize
 * must have built checkSumTable and firstName before GetCheckSumSymbols is called.
 */
using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the RM4SCC Barcode.
    /// </summary>
    public class PdfRm4sccBarcode : PdfPostalBarcode
    {
        /// <summary>
        /// Six rows of six characters, indexed as [row][col]. Each cell holds the character whose
        /// Data has that row in its high byte and that column in its low byte: 'Z' (0x0000) sits at
        /// [0][0] and '0' (0x0101) sits at [1][1]. The table and the Data values below agree in
        /// this way.
        /// </summary>
        private Char[][] checkSumTable;

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfRm4sccBarcode"/> class.
        /// </summary>
        public PdfRm4sccBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfRm4sccBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfRm4sccBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            // Base setup runs first, so these assignments replace any values it gives the same
            // fields.
            base.Initialize();

            startSymbol = '(';
            stopSymbol = ')';
            enableCheckSum = true;
            allowedSymbols = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";

            checkSumTable = new Char[][] {
			new Char[]{'Z', 'U', 'V', 'W', 'X', 'Y'},
			new Char[]{ '5', '0', '1', '2', '3', '4' },
			new Char[]{'B', '6', '7', '8', '9', 'A'},
			new Char[]{'H', 'C', 'D', 'E', 'F', 'G'},
			new Char[]{'N', 'I', 'J', 'K', 'L', 'M'},
			new Char[]{'T', 'O', 'P', 'Q', 'R', 'S'}
		};

            // The second argument packs the checksum row into its high byte and the column into
            // its low byte; the byte array is the pattern handed to PostalBarcodeCharacter.
            firstName['0'] = new PostalBarcodeCharacter('0', 0x0101, new byte[] { 0, 0, 2, 2 });
            firstName['1'] = new PostalBarcodeCharacter('1', 0x0102, new byte[] { 0, 6, 3, 2 });
            firstName['2'] = new PostalBarcodeCharacter('2', 0x0103, new byte[] { 0, 6, 2, 3 });
            firstName['3'] = new PostalBarcodeCharacter('3', 0x0104, new byte[] { 6, 0, 3, 2 });
            firstName['4'] = new PostalBarcodeCharacter('4', 0x0105, new byte[] { 6, 0, 2, 3 });
            firstName['5'] = new PostalBarcodeCharacter('5', 0x0100, new byte[] { 6, 6, 3, 3 });
            firstName['6'] = new PostalBarcodeCharacter('6', 0x0201, new byte[] { 0, 3, 6, 2 });
            firstName['7'] = new PostalBarcodeCharacter('7', 0x0202, new byte[] { 0, 2, 0, 2 });
            firstName['8'] = new PostalBarcodeCharacter('8', 0x0203, new byte[] { 0, 2, 6, 3 });
            firstName['9'] = new PostalBarcodeCharacter('9', 0x0204, new byte[] { 6, 3, 0, 2 });
            firstName['A'] = new PostalBarcodeCharacter('A', 0x0205, new byte[] { 6, 3, 6, 3 });
            firstName['B'] = new PostalBarcodeCharacter('B', 0x0200, new byte[] { 6, 2, 0, 3 });
            firstName['C'] = new PostalBarcodeCharacter('C', 0x0301, new byte[] { 0, 3, 2, 6 });
            firstName['D'] = new PostalBarcodeCharacter('D', 0x0302, new byte[] { 0, 2, 3, 6 });
            firstName['E'] = new PostalBarcodeCharacter('E', 0x0303, new byte[] { 0, 2, 2, 0 });
            firstName['F'] = new PostalBarcodeCharacter('F', 0x0304, new byte[] { 6, 3, 3, 6 });
            firstName['G'] = new PostalBarcodeCharacter('G', 0x0305, new byte[] { 6, 3, 2, 0 });
            firstName['H'] = new PostalBarcodeCharacter('H', 0x0300, new byte[] { 6, 2, 3, 0 });
            firstName['I'] = new PostalBarcodeCharacter('I', 0x0401, new byte[] { 3, 0, 6, 2 });
            firstName['J'] = new PostalBarcodeCharacter('J', 0x0402, new byte[] { 3, 6, 0, 2 });
            firstName['K'] = new PostalBarcodeCharacter('K', 0x0403, new byte[] { 3, 6, 6, 3 });
            firstName['L'] = new PostalBarcodeCharacter('L', 0x0404, new byte[] { 2, 0, 0, 2 });
            firstName['M'] = new PostalBarcodeCharacter('M', 0x0405, new byte[] { 2, 0, 6, 3 });
            firstName['N'] = new PostalBarcodeCharacter('N', 0x0400, new byte[] { 2, 6, 0, 3 });
            firstName['O'] = new PostalBarcodeCharacter('O', 0x0501, new byte[] { 3, 0, 2, 6 });
            firstName['P'] = new PostalBarcodeCharacter('P', 0x0502, new byte[] { 3, 6, 3, 6 });
            firstName['Q'] = new PostalBarcodeCharacter('Q', 0x0503, new byte[] { 3, 6, 2, 0 });
            firstName['R'] = new PostalBarcodeCharacter('R', 0x0504, new byte[] { 2, 0, 3, 6 });
            firstName['S'] = new PostalBarcodeCharacter('S', 0x0505, new byte[] { 2, 0, 2, 0 });
            firstName['T'] = new PostalBarcodeCharacter('T', 0x0500, new byte[] { 2, 6, 3, 0 });
            firstName['U'] = new PostalBarcodeCharacter('U', 0x0001, new byte[] { 3, 3, 6, 6 });
            firstName['V'] = new PostalBarcodeCharacter('V', 0x0002, new byte[] { 3, 2, 0, 6 });
            firstName['W'] = new PostalBarcodeCharacter('W', 0x0003, new byte[] { 3, 2, 6, 0 });
            firstName['X'] = new PostalBarcodeCharacter('X', 0x0004, new byte[] { 2, 3, 0, 6 });
            firstName['Y'] = new PostalBarcodeCharacter('Y', 0x0005, new byte[] { 2, 3, 6, 0 });
            firstName['Z'] = new PostalBarcodeCharacter('Z', 0x0000, new byte[] { 2, 2, 0, 0 });

            // The start and stop entries carry Data 0x0000 and are not in allowedSymbols; the
            // checksum loop reads Data only for characters of this.data.
            firstName['('] = new PostalBarcodeCharacter('(', 0x0000, new byte[] { 3 });
            firstName[')'] = new PostalBarcodeCharacter(')', 0x0000, new byte[] { 2 });
        }

        protected internal override Char[] GetCheckSumSymbols()
        {
            // When enableCheckSum is false, the method returns null rather than an empty array.
            if (enableCheckSum)
            {
                Char[] chs = new Char[1];

                Int32 row = 0;
                Int32 col = 0;

                for (Int32 i = 0; i < this.data.Length; i++)
                {
                    // Every data character must have an entry in firstName and must be a
                    // PostalBarcodeCharacter, or the lookup or cast fails.
                    PostalBarcodeCharacter item = (PostalBarcodeCharacter)firstName[this.data[i]];
                    // Data >> 8 yields the row and Data & 0xFF yields the column; for 'A' (0x0205)
                    // that is row 2, column 5.
                    row += item.Data >> 8;
                    col += item.Data & 0xFF;
                }

                // Taking both sums modulo 6 keeps the indexes inside the 6×6 table. For the data
                // "A1", 'A' gives row 2, column 5 and '1' gives row 1, column 2. The sums are 3
                // and 7, which reduce to row 3, column 1, and checkSumTable[3][1] is 'C'.
                row %= 6;
                col %= 6;

                chs[0] = checkSumTable[row][col];

                return chs;
            }
            else
                return null;
        }
    }
}
