/*
 * Builds a Code 93 style barcode on top of Pdf1DBarcode. Initialize fills the firstName table with
 * one entry per character: the character, its numeric value and a width pattern. It also sets the
 * start and stop symbols, the allowed characters and the checksum flag. GetCheckSumSymbols reads
 * that table to weight the values of the text returned by GetDataToEncode, and yields two check
 * characters, the second computed over the data plus the first. The table must be filled before a
 * checksum is requested, since every value comes from it.
 */
namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Code 93 barcode representation.
	/// </summary>
	public class PdfCode93Barcode : Pdf1DBarcode
	{
		/// <summary>
		/// Initializes a new instance of <see cref="PdfCode93Barcode"/>.
		/// </summary>
		public PdfCode93Barcode()
			: base()
		{
		}

		/// <summary>
		/// Initializes a new instance of <see cref="PdfCode93Barcode"/> with the specified string to encode.
		/// </summary>
		/// <param name="data">The string to encode.</param>
		public PdfCode93Barcode(string data)
			: this()
		{
			// Runs after this(), so the assignment sees the state the parameterless constructor
			// leaves.
			Data = data;
		}

		#region Methods

		/// <summary>
		/// Initializes the barcode.
		/// </summary>
		protected override void Initialize()
		{
			// Start and stop symbols differ: the stop entry below has a seven-element pattern,
			// while every other entry has six.
			startSymbol = '*';
			stopSymbol = 'ÿ';
			// The entries 'û' through 'þ' are not listed here, so they sit in the table with
			// values 43 to 46 but are not accepted as input characters.
			allowedSymbols = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%";
			// Turning this off makes GetCheckSumSymbols return null instead of two characters.
			enableCheckSum = true;
			intercharacterGapSize = 0;

			// Values 0 to 46 are each used by at least one entry, so every remainder modulo 47 in
			// GetCheckSumSymbols has a matching entry; '*' and 'ÿ' share value 0 with '0'.
			firstName['0'] = new Pcl.BarcodeCharacter('0', 0, new byte[6] { 1, 3, 1, 1, 1, 2 });
			firstName['1'] = new Pcl.BarcodeCharacter('1', 1, new byte[6] { 1, 1, 1, 2, 1, 3 });
			firstName['2'] = new Pcl.BarcodeCharacter('2', 2, new byte[6] { 1, 1, 1, 3, 1, 2 });
			firstName['3'] = new Pcl.BarcodeCharacter('3', 3, new byte[6] { 1, 1, 1, 4, 1, 1 });
			firstName['4'] = new Pcl.BarcodeCharacter('4', 4, new byte[6] { 1, 2, 1, 1, 1, 3 });
			firstName['5'] = new Pcl.BarcodeCharacter('5', 5, new byte[6] { 1, 2, 1, 2, 1, 2 });
			firstName['6'] = new Pcl.BarcodeCharacter('6', 6, new byte[6] { 1, 2, 1, 3, 1, 1 });
			firstName['7'] = new Pcl.BarcodeCharacter('7', 7, new byte[6] { 1, 1, 1, 1, 1, 4 });
			firstName['8'] = new Pcl.BarcodeCharacter('8', 8, new byte[6] { 1, 3, 1, 2, 1, 1 });
			firstName['9'] = new Pcl.BarcodeCharacter('9', 9, new byte[6] { 1, 4, 1, 1, 1, 1 });

			firstName['A'] = new Pcl.BarcodeCharacter('A', 10, new byte[6] { 2, 1, 1, 1, 1, 3 });
			firstName['B'] = new Pcl.BarcodeCharacter('B', 11, new byte[6] { 2, 1, 1, 2, 1, 2 });
			firstName['C'] = new Pcl.BarcodeCharacter('C', 12, new byte[6] { 2, 1, 1, 3, 1, 1 });
			firstName['D'] = new Pcl.BarcodeCharacter('D', 13, new byte[6] { 2, 2, 1, 1, 1, 2 });
			firstName['E'] = new Pcl.BarcodeCharacter('E', 14, new byte[6] { 2, 2, 1, 2, 1, 1 });
			firstName['F'] = new Pcl.BarcodeCharacter('F', 15, new byte[6] { 2, 3, 1, 1, 1, 1 });
			firstName['G'] = new Pcl.BarcodeCharacter('G', 16, new byte[6] { 1, 1, 2, 1, 1, 3 });
			firstName['H'] = new Pcl.BarcodeCharacter('H', 17, new byte[6] { 1, 1, 2, 2, 1, 2 });
			firstName['I'] = new Pcl.BarcodeCharacter('I', 18, new byte[6] { 1, 1, 2, 3, 1, 1 });
			firstName['J'] = new Pcl.BarcodeCharacter('J', 19, new byte[6] { 1, 2, 2, 1, 1, 2 });
			firstName['K'] = new Pcl.BarcodeCharacter('K', 20, new byte[6] { 1, 3, 2, 1, 1, 1 });
			firstName['L'] = new Pcl.BarcodeCharacter('L', 21, new byte[6] { 1, 1, 1, 1, 2, 3 });
			firstName['M'] = new Pcl.BarcodeCharacter('M', 22, new byte[6] { 1, 1, 1, 2, 2, 2 });
			firstName['N'] = new Pcl.BarcodeCharacter('N', 23, new byte[6] { 1, 1, 1, 3, 2, 1 });
			firstName['O'] = new Pcl.BarcodeCharacter('O', 24, new byte[6] { 1, 2, 1, 1, 2, 2 });
			firstName['P'] = new Pcl.BarcodeCharacter('P', 25, new byte[6] { 1, 3, 1, 1, 2, 1 });
			firstName['Q'] = new Pcl.BarcodeCharacter('Q', 26, new byte[6] { 2, 1, 2, 1, 1, 2 });
			firstName['R'] = new Pcl.BarcodeCharacter('R', 27, new byte[6] { 2, 1, 2, 2, 1, 1 });
			firstName['S'] = new Pcl.BarcodeCharacter('S', 28, new byte[6] { 2, 1, 1, 1, 2, 2 });
			firstName['T'] = new Pcl.BarcodeCharacter('T', 29, new byte[6] { 2, 1, 1, 2, 2, 1 });
			firstName['U'] = new Pcl.BarcodeCharacter('U', 30, new byte[6] { 2, 2, 1, 1, 2, 1 });
			firstName['V'] = new Pcl.BarcodeCharacter('V', 31, new byte[6] { 2, 2, 2, 1, 1, 1 });
			firstName['W'] = new Pcl.BarcodeCharacter('W', 32, new byte[6] { 1, 1, 2, 1, 2, 2 });
			firstName['X'] = new Pcl.BarcodeCharacter('X', 33, new byte[6] { 1, 1, 2, 2, 2, 1 });
			firstName['Y'] = new Pcl.BarcodeCharacter('Y', 34, new byte[6] { 1, 2, 2, 1, 2, 1 });
			firstName['Z'] = new Pcl.BarcodeCharacter('Z', 35, new byte[6] { 1, 2, 3, 1, 1, 1 });

			firstName['-'] = new Pcl.BarcodeCharacter('-', 36, new byte[6] { 1, 2, 1, 1, 3, 1 });
			firstName['.'] = new Pcl.BarcodeCharacter('.', 37, new byte[6] { 3, 1, 1, 1, 1, 2 });
			firstName[' '] = new Pcl.BarcodeCharacter(' ', 38, new byte[6] { 3, 1, 1, 2, 1, 1 });
			firstName['$'] = new Pcl.BarcodeCharacter('$', 39, new byte[6] { 3, 2, 1, 1, 1, 1 });
			firstName['/'] = new Pcl.BarcodeCharacter('/', 40, new byte[6] { 1, 1, 2, 1, 3, 1 });
			firstName['+'] = new Pcl.BarcodeCharacter('+', 41, new byte[6] { 1, 1, 3, 1, 2, 1 });
			firstName['%'] = new Pcl.BarcodeCharacter('%', 42, new byte[6] { 2, 1, 1, 1, 3, 1 });
			firstName['*'] = new Pcl.BarcodeCharacter('*', 0, new byte[6] { 1, 1, 1, 1, 4, 1 });
			firstName['ÿ'] = new Pcl.BarcodeCharacter('ÿ', 0, new byte[7] { 1, 1, 1, 1, 4, 1, 1 });
			firstName['û'] = new Pcl.BarcodeCharacter('û', 43, new byte[6] { 1, 2, 1, 2, 2, 1 });
			firstName['ü'] = new Pcl.BarcodeCharacter('ü', 44, new byte[6] { 3, 1, 2, 1, 1, 1 });
			firstName['ý'] = new Pcl.BarcodeCharacter('ý', 45, new byte[6] { 3, 1, 1, 1, 2, 1 });
			firstName['þ'] = new Pcl.BarcodeCharacter('þ', 46, new byte[6] { 1, 2, 2, 2, 1, 1 });
		}

		/// <summary>
		/// Gets barcode CheckSum symbols based on barcode data.
		/// </summary>
		/// <returns>An array of CheckSum symbols char.</returns>
		protected internal override char[] GetCheckSumSymbols()
		{
			// When disabled, null is returned rather than an empty array, so callers must handle
			// null.
			if (enableCheckSum)
			{
				// A slot that is never assigned stays '\0', which is what the caller gets when no
				// symbol is found for a computed value.
				char[] checkSumSymbols = new char[2];
				int value = 0;
				string _data = GetDataToEncode(data);
				var length = _data.Length;
				for (int i = 0; i < length; i++)
				{
					// Weights count from the rightmost character: 1, 2, ... up to 20, then back to
					// 1. For example, with 25 characters, i = 5 gets weight 20 and i = 4 gets
					// weight 1.
					int num = (length - i) % 20;
					if (num == 0)
					{
						num = 20;
					}

					// Characters whose table entry is null add nothing to the sum.
					var symbol_C = firstName[_data[i]];
					if (symbol_C != null)
						value += symbol_C.Data * num;
				}

				// Worked example: for data "AB" the weights are 2 and 1, so 10*2 + 11*1 = 31, and
				// 31 mod 47 = 31, the value of 'V'.
				value %= 47;
				var checkSumSymbol_C = GetSymbolByValue(value);

				if (checkSumSymbol_C != 0)
				{
					checkSumSymbols[0] = checkSumSymbol_C;
					// The first check character is appended so the second sum covers it; if none
					// was found, the second sum runs over the data alone.
					_data = _data + checkSumSymbol_C;
				}

				value = 0;
				length = _data.Length;
				for (int i = 0; i < length; i++)
				{
					// Same weighting, but cycling at 15. Continuing "AB" with its value-31 check
					// character, weights 3, 2, 1 give 30 + 22 + 31 = 83, and 83 mod 47 = 36, the
					// value of '-'.
					int num = (length - i) % 15;
					if (num == 0)
					{
						num = 15;
					}

					var symbol_K = firstName[_data[i]];
					if (symbol_K != null)
						value += symbol_K.Data * num;
				}

				value %= 47;
				var checkSumSymbol_K = GetSymbolByValue(value);

				if (checkSumSymbol_K != 0)
				{
					checkSumSymbols[1] = checkSumSymbol_K;
				}

				// Index 0 holds the check character from the first pass and index 1 the one from
				// the second.
				return checkSumSymbols;
			}

			return null;
		}

		#endregion
	}
}
