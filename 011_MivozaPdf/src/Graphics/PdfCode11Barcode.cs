/*
 * Sets up the shared 1D barcode rendering for Code 11. Initialize, run from the base constructor
 * after its defaults, fills the symbol map with each character's check sum value and bar/space
 * width pattern, and sets the start/stop symbol and allowed characters. GetCheckSumSymbols, used
 * by the base when building both the encoded symbols and the shown text, adds a C check symbol
 * and, for longer data, a K symbol computed from those values.
 */
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents Code 11 1D barcode.
	/// </summary>
	public class PdfCode11Barcode : Pdf1DBarcode
	{
		/// <summary>
		/// Instanciates a new instance of <see cref="PdfCode11Barcode"/>.
		/// </summary>
		public PdfCode11Barcode()
		{
		}

		/// <summary>
		/// Instanciates a new instance of <see cref="PdfCode11Barcode"/> and initializes it with the specified data.
		/// </summary>
		/// <param name="data">A <see cref="System.String"/> that represents barcode data.</param>
		public PdfCode11Barcode(string data)
			: base(data)
		{
		}


		/// <summary>
		/// Provide initialization of the Code11 barcode.
		/// </summary>
		protected override void Initialize()
		{
			// The base constructor sets its defaults before calling this method, so these
			// assignments, including turning the check sum on, override them.
			startSymbol = '*';
			stopSymbol = '*';
			allowedSymbols = "0123456789-";
			enableCheckSum = true;
			firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 1, 1, 1, 1, 2 });
			firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 2, 1, 1, 1, 2 });
			firstName['2'] = new BarcodeCharacter('2', 2, new byte[] { 1, 2, 1, 1, 2 });
			firstName['3'] = new BarcodeCharacter('3', 3, new byte[] { 2, 2, 1, 1, 1 });
			firstName['4'] = new BarcodeCharacter('4', 4, new byte[] { 1, 1, 2, 1, 2 });
			firstName['5'] = new BarcodeCharacter('5', 5, new byte[] { 2, 1, 2, 1, 1 });
			firstName['6'] = new BarcodeCharacter('6', 6, new byte[] { 1, 2, 2, 1, 1 });
			firstName['7'] = new BarcodeCharacter('7', 7, new byte[] { 1, 1, 1, 2, 2 });
			firstName['8'] = new BarcodeCharacter('8', 8, new byte[] { 2, 1, 1, 2, 1 });
			firstName['9'] = new BarcodeCharacter('9', 9, new byte[] { 2, 1, 1, 1, 1 });
			// Value 10 lets a check sum remainder of 10 map back to '-' through GetSymbolByValue.
			firstName['-'] = new BarcodeCharacter('-', 10, new byte[] { 1, 1, 2, 1, 1 });
			firstName['*'] = new BarcodeCharacter('*', 0, new byte[] { 1, 1, 2, 2, 1 });
		}

		/// <summary>
		/// Returns array of check sum symbols.
		/// </summary>
		/// <returns>Array of check sum symbols.</returns>
		protected internal override char[] GetCheckSumSymbols()
		{
			if (enableCheckSum)
			{
				char checkSumSymbolC = '\0';
				char checkSumSymbolK = '\0';

				#region Calculate C check sum symbol.

				int checkSumC = 0;
				string data = this.data;
				int length = data.Length;
				int currentLength;
				for (int i = 0; i < length; i++)
				{
					// Weights run 1 to 10 from the rightmost character and then repeat; for "12",
					// '1' weighs 2 and '2' weighs 1, the sum is 4, and the C symbol is '4'.
					currentLength = (length - i) % 10;

					if (currentLength == 0)
						currentLength = 10;

					BarcodeCharacter element = this.firstName[data[i]];

					if (element != null)
						checkSumC += element.Data * currentLength;
				}

				checkSumC = checkSumC % 11;

				checkSumSymbolC = GetSymbolByValue(checkSumC);

				if (checkSumSymbolC != '\0')
					data = data + checkSumSymbolC;

				#endregion

				#region Calculate K check sum symbol.

				// K is added only when data plus C reaches 10 characters, that is for data of 9 or
				// more; its weights cycle 1 to 9 from the right and include C.
				if (data.Length >= 10)
				{
					int checkSumK = 0;

					length = data.Length;

					for (int i = 0; i < length; i++)
					{
						currentLength = (length - i) % 9;
						if (currentLength == 0)
							currentLength = 9;

						BarcodeCharacter element = this.firstName[data[i]];

						if (element != null)
							checkSumK += element.Data * currentLength;
					}

					checkSumK = checkSumK % 11;

					checkSumSymbolK = GetSymbolByValue(checkSumK);
				}

				#endregion

				// The result holds C first and, when K was found, K second.
				int symbolsCount = 1;

				if (checkSumSymbolK != '\0')
					symbolsCount++;

				char[] symbols = new char[symbolsCount];

				symbols[0] = checkSumSymbolC;

				if (checkSumSymbolK != '\0')
					symbols[1] = checkSumSymbolK;

				return symbols;
			}

			return null;
		}
	}
}
