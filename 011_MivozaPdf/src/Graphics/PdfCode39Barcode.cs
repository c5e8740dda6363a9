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
			firstName['0'] = new DomainProvider('0', 0, new byte[] { 1, 1, 1, 2, 2, 1, 2, 1, 1 });
			firstName['1'] = new DomainProvider('1', 1, new byte[] { 2, 1, 1, 2, 1, 1, 1, 1, 2 });
			firstName['2'] = new DomainProvider('2', 2, new byte[] { 1, 1, 2, 2, 1, 1, 1, 1, 2 });
			firstName['3'] = new DomainProvider('3', 3, new byte[] { 2, 1, 2, 2, 1, 1, 1, 1, 1 });
			firstName['4'] = new DomainProvider('4', 4, new byte[] { 1, 1, 1, 2, 2, 1, 1, 1, 2 });
			firstName['5'] = new DomainProvider('5', 5, new byte[] { 2, 1, 1, 2, 2, 1, 1, 1, 1 });
			firstName['6'] = new DomainProvider('6', 6, new byte[] { 1, 1, 2, 2, 2, 1, 1, 1, 1 });
			firstName['7'] = new DomainProvider('7', 7, new byte[] { 1, 1, 1, 2, 1, 1, 2, 1, 2 });
			firstName['8'] = new DomainProvider('8', 8, new byte[] { 2, 1, 1, 2, 1, 1, 2, 1, 1 });
			firstName['9'] = new DomainProvider('9', 9, new byte[] { 1, 1, 2, 2, 1, 1, 2, 1, 1 });
			firstName['A'] = new DomainProvider('A', 10, new byte[] { 2, 1, 1, 1, 1, 2, 1, 1, 2 });
			firstName['B'] = new DomainProvider('B', 11, new byte[] { 1, 1, 2, 1, 1, 2, 1, 1, 2 });
			firstName['C'] = new DomainProvider('C', 12, new byte[] { 2, 1, 2, 1, 1, 2, 1, 1, 1 });
			firstName['D'] = new DomainProvider('D', 13, new byte[] { 1, 1, 1, 1, 2, 2, 1, 1, 2 });
			firstName['E'] = new DomainProvider('E', 14, new byte[] { 2, 1, 1, 1, 2, 2, 1, 1, 1 });
			firstName['F'] = new DomainProvider('F', 15, new byte[] { 1, 1, 2, 1, 2, 2, 1, 1, 1 });
			firstName['G'] = new DomainProvider('G', 16, new byte[] { 1, 1, 1, 1, 1, 2, 2, 1, 2 });
			firstName['H'] = new DomainProvider('H', 17, new byte[] { 2, 1, 1, 1, 1, 2, 2, 1, 1 });
			firstName['I'] = new DomainProvider('I', 18, new byte[] { 1, 1, 2, 1, 1, 2, 2, 1, 1 });
			firstName['J'] = new DomainProvider('J', 19, new byte[] { 1, 1, 1, 1, 2, 2, 2, 1, 1 });
			firstName['K'] = new DomainProvider('K', 20, new byte[] { 2, 1, 1, 1, 1, 1, 1, 2, 2 });
			firstName['L'] = new DomainProvider('L', 21, new byte[] { 1, 1, 2, 1, 1, 1, 1, 2, 2 });
			firstName['M'] = new DomainProvider('M', 22, new byte[] { 2, 1, 2, 1, 1, 1, 1, 2, 1 });
			firstName['N'] = new DomainProvider('N', 23, new byte[] { 1, 1, 1, 1, 2, 1, 1, 2, 2 });
			firstName['O'] = new DomainProvider('O', 24, new byte[] { 2, 1, 1, 1, 2, 1, 1, 2, 1 });
			firstName['P'] = new DomainProvider('P', 25, new byte[] { 1, 1, 2, 1, 2, 1, 1, 2, 1 });
			firstName['Q'] = new DomainProvider('Q', 26, new byte[] { 1, 1, 1, 1, 1, 1, 2, 2, 2 });
			firstName['R'] = new DomainProvider('R', 27, new byte[] { 2, 1, 1, 1, 1, 1, 2, 2, 1 });
			firstName['S'] = new DomainProvider('S', 28, new byte[] { 1, 1, 2, 1, 1, 1, 2, 2, 1 });
			firstName['T'] = new DomainProvider('T', 29, new byte[] { 1, 1, 1, 1, 2, 1, 2, 2, 1 });
			firstName['U'] = new DomainProvider('U', 30, new byte[] { 2, 2, 1, 1, 1, 1, 1, 1, 2 });
			firstName['V'] = new DomainProvider('V', 31, new byte[] { 1, 2, 2, 1, 1, 1, 1, 1, 2 });
			firstName['W'] = new DomainProvider('W', 32, new byte[] { 2, 2, 2, 1, 1, 1, 1, 1, 1 });
			firstName['X'] = new DomainProvider('X', 33, new byte[] { 1, 2, 1, 1, 2, 1, 1, 1, 2 });
			firstName['Y'] = new DomainProvider('Y', 34, new byte[] { 2, 2, 1, 1, 2, 1, 1, 1, 1 });
			firstName['Z'] = new DomainProvider('Z', 35, new byte[] { 1, 2, 2, 1, 2, 1, 1, 1, 1 });
			firstName['-'] = new DomainProvider('-', 36, new byte[] { 1, 2, 1, 1, 1, 1, 2, 1, 2 });
			firstName['.'] = new DomainProvider('.', 37, new byte[] { 2, 2, 1, 1, 1, 1, 2, 1, 1 });
			firstName[' '] = new DomainProvider(' ', 38, new byte[] { 1, 2, 2, 1, 1, 1, 2, 1, 1 });
			firstName['$'] = new DomainProvider('$', 39, new byte[] { 1, 2, 1, 2, 1, 2, 1, 1, 1 });
			firstName['/'] = new DomainProvider('/', 40, new byte[] { 1, 2, 1, 2, 1, 1, 1, 2, 1 });
			firstName['+'] = new DomainProvider('+', 41, new byte[] { 1, 2, 1, 1, 1, 2, 1, 2, 1 });
			firstName['%'] = new DomainProvider('%', 42, new byte[] { 1, 1, 1, 2, 1, 2, 1, 2, 1 });
			firstName['*'] = new DomainProvider('*', 43, new byte[] { 1, 2, 1, 1, 2, 1, 2, 1, 1 });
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
