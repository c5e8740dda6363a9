using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents Code 39 1D barcode: digits, capital letters, space and - . $ / + %, framed by
	/// '*' start and stop symbols; the optional check symbol is the sum of the values modulo 43.
	/// </summary>
	public class PdfCode39Barcode : Pdf1DBarcode
	{
		/// <summary>
		/// Width of a wide bar or space in narrow ones: an element wider than one module in the
		/// symbol table is drawn this wide.
		/// </summary>
		protected double wideToNarrowRatio;

		/// <summary>
		/// Instanciates a new instance of <see cref="PdfCode39Barcode"/>.
		/// </summary>
		public PdfCode39Barcode()
		{
		}

		/// <summary>
		/// Instanciates a new instance of <see cref="PdfCode39Barcode"/> and initializes it with the specified data.
		/// </summary>
		/// <param name="data">A <see cref="System.String"/> that represents barcode data.</param>
		public PdfCode39Barcode(string data)
			: base(data)
		{
		}

		/// <summary>
		/// Provide initialization of the Code39 barcode. Each symbol is five bars and four spaces,
		/// three of them wide (2 modules), the others narrow (1 module).
		/// </summary>
		protected override void Initialize()
		{
			startSymbol = '*';
			stopSymbol = '*';
			wideToNarrowRatio = 2;
			allowedSymbols = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%";
			firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 1, 1, 1, 2, 2, 1, 2, 1, 1 });
			firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 2, 1, 1, 2, 1, 1, 1, 1, 2 });
			firstName['2'] = new BarcodeCharacter('2', 2, new byte[] { 1, 1, 2, 2, 1, 1, 1, 1, 2 });
			firstName['3'] = new BarcodeCharacter('3', 3, new byte[] { 2, 1, 2, 2, 1, 1, 1, 1, 1 });
			firstName['4'] = new BarcodeCharacter('4', 4, new byte[] { 1, 1, 1, 2, 2, 1, 1, 1, 2 });
			firstName['5'] = new BarcodeCharacter('5', 5, new byte[] { 2, 1, 1, 2, 2, 1, 1, 1, 1 });
			firstName['6'] = new BarcodeCharacter('6', 6, new byte[] { 1, 1, 2, 2, 2, 1, 1, 1, 1 });
			firstName['7'] = new BarcodeCharacter('7', 7, new byte[] { 1, 1, 1, 2, 1, 1, 2, 1, 2 });
			firstName['8'] = new BarcodeCharacter('8', 8, new byte[] { 2, 1, 1, 2, 1, 1, 2, 1, 1 });
			firstName['9'] = new BarcodeCharacter('9', 9, new byte[] { 1, 1, 2, 2, 1, 1, 2, 1, 1 });
			firstName['A'] = new BarcodeCharacter('A', 10, new byte[] { 2, 1, 1, 1, 1, 2, 1, 1, 2 });
			firstName['B'] = new BarcodeCharacter('B', 11, new byte[] { 1, 1, 2, 1, 1, 2, 1, 1, 2 });
			firstName['C'] = new BarcodeCharacter('C', 12, new byte[] { 2, 1, 2, 1, 1, 2, 1, 1, 1 });
			firstName['D'] = new BarcodeCharacter('D', 13, new byte[] { 1, 1, 1, 1, 2, 2, 1, 1, 2 });
			firstName['E'] = new BarcodeCharacter('E', 14, new byte[] { 2, 1, 1, 1, 2, 2, 1, 1, 1 });
			firstName['F'] = new BarcodeCharacter('F', 15, new byte[] { 1, 1, 2, 1, 2, 2, 1, 1, 1 });
			firstName['G'] = new BarcodeCharacter('G', 16, new byte[] { 1, 1, 1, 1, 1, 2, 2, 1, 2 });
			firstName['H'] = new BarcodeCharacter('H', 17, new byte[] { 2, 1, 1, 1, 1, 2, 2, 1, 1 });
			firstName['I'] = new BarcodeCharacter('I', 18, new byte[] { 1, 1, 2, 1, 1, 2, 2, 1, 1 });
			firstName['J'] = new BarcodeCharacter('J', 19, new byte[] { 1, 1, 1, 1, 2, 2, 2, 1, 1 });
			firstName['K'] = new BarcodeCharacter('K', 20, new byte[] { 2, 1, 1, 1, 1, 1, 1, 2, 2 });
			firstName['L'] = new BarcodeCharacter('L', 21, new byte[] { 1, 1, 2, 1, 1, 1, 1, 2, 2 });
			firstName['M'] = new BarcodeCharacter('M', 22, new byte[] { 2, 1, 2, 1, 1, 1, 1, 2, 1 });
			firstName['N'] = new BarcodeCharacter('N', 23, new byte[] { 1, 1, 1, 1, 2, 1, 1, 2, 2 });
			firstName['O'] = new BarcodeCharacter('O', 24, new byte[] { 2, 1, 1, 1, 2, 1, 1, 2, 1 });
			firstName['P'] = new BarcodeCharacter('P', 25, new byte[] { 1, 1, 2, 1, 2, 1, 1, 2, 1 });
			firstName['Q'] = new BarcodeCharacter('Q', 26, new byte[] { 1, 1, 1, 1, 1, 1, 2, 2, 2 });
			firstName['R'] = new BarcodeCharacter('R', 27, new byte[] { 2, 1, 1, 1, 1, 1, 2, 2, 1 });
			firstName['S'] = new BarcodeCharacter('S', 28, new byte[] { 1, 1, 2, 1, 1, 1, 2, 2, 1 });
			firstName['T'] = new BarcodeCharacter('T', 29, new byte[] { 1, 1, 1, 1, 2, 1, 2, 2, 1 });
			firstName['U'] = new BarcodeCharacter('U', 30, new byte[] { 2, 2, 1, 1, 1, 1, 1, 1, 2 });
			firstName['V'] = new BarcodeCharacter('V', 31, new byte[] { 1, 2, 2, 1, 1, 1, 1, 1, 2 });
			firstName['W'] = new BarcodeCharacter('W', 32, new byte[] { 2, 2, 2, 1, 1, 1, 1, 1, 1 });
			firstName['X'] = new BarcodeCharacter('X', 33, new byte[] { 1, 2, 1, 1, 2, 1, 1, 1, 2 });
			firstName['Y'] = new BarcodeCharacter('Y', 34, new byte[] { 2, 2, 1, 1, 2, 1, 1, 1, 1 });
			firstName['Z'] = new BarcodeCharacter('Z', 35, new byte[] { 1, 2, 2, 1, 2, 1, 1, 1, 1 });
			firstName['-'] = new BarcodeCharacter('-', 36, new byte[] { 1, 2, 1, 1, 1, 1, 2, 1, 2 });
			firstName['.'] = new BarcodeCharacter('.', 37, new byte[] { 2, 2, 1, 1, 1, 1, 2, 1, 1 });
			firstName[' '] = new BarcodeCharacter(' ', 38, new byte[] { 1, 2, 2, 1, 1, 1, 2, 1, 1 });
			firstName['$'] = new BarcodeCharacter('$', 39, new byte[] { 1, 2, 1, 2, 1, 2, 1, 1, 1 });
			firstName['/'] = new BarcodeCharacter('/', 40, new byte[] { 1, 2, 1, 2, 1, 1, 1, 2, 1 });
			firstName['+'] = new BarcodeCharacter('+', 41, new byte[] { 1, 2, 1, 1, 1, 2, 1, 2, 1 });
			firstName['%'] = new BarcodeCharacter('%', 42, new byte[] { 1, 1, 1, 2, 1, 2, 1, 2, 1 });
			firstName['*'] = new BarcodeCharacter('*', 43, new byte[] { 1, 2, 1, 1, 2, 1, 2, 1, 1 });
		}

		/// <summary>
		/// Returns array of check sum symbols.
		/// </summary>
		/// <returns>Array of check sum symbols.</returns>
		protected internal override char[] GetCheckSumSymbols()
		{
			if (enableCheckSum)
			{
				int sum = 0;
				string symbols = GetDataToEncode(data);
				for (int i = 0; i < symbols.Length; i++)
				{
					sum += firstName[symbols[i]].Data;
				}

				return new[] { GetSymbolByValue(sum % 43) };
			}

			return null;
		}
	}
}
