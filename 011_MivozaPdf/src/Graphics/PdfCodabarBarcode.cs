using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents codabar 1D barcode.
	/// </summary>
	public class PdfCodabarBarcode : Pdf1DBarcode
	{
		/// <summary>
		/// Instantiates a new instance of <see cref="PdfCodabarBarcode"/>.
		/// </summary>
		public PdfCodabarBarcode()
		{
		}

		/// <summary>
		/// Instantiates a new instance of <see cref="PdfCodabarBarcode"/> and initializes it with the specified data.
		/// </summary>
		/// <param name="data">A <see cref="System.String"/> that represents barcode data.</param>
		public PdfCodabarBarcode(string data)
		{
			// Calls the parameterless base constructor first, so Initialize runs before Data is
			// assigned.
			Data = data;
		}

		/// <summary>
		/// Provide initialization of the codabar barcode.
		/// </summary>
		protected override void Initialize()
		{
			// Start and stop are always A and B, and they are not in allowedSymbols, so user data
			// cannot contain them.
			startSymbol = 'A';
			stopSymbol = 'B';
			allowedSymbols = "0123456789-$:/.+";

			// Every Data value is 0, so these entries cannot be told apart by value;
			// GetSymbolByValue is not meaningful for this barcode.
			this.firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 1, 1, 1, 1, 1, 2, 2 });
			this.firstName['1'] = new BarcodeCharacter('1', 0, new byte[] { 1, 1, 1, 1, 2, 2, 1 });
			this.firstName['2'] = new BarcodeCharacter('2', 0, new byte[] { 1, 1, 1, 2, 1, 1, 2 });
			this.firstName['3'] = new BarcodeCharacter('3', 0, new byte[] { 2, 2, 1, 1, 1, 1, 1 });
			this.firstName['4'] = new BarcodeCharacter('4', 0, new byte[] { 1, 1, 2, 1, 1, 2, 1 });
			this.firstName['5'] = new BarcodeCharacter('5', 0, new byte[] { 2, 1, 1, 1, 1, 2, 1 });
			this.firstName['6'] = new BarcodeCharacter('6', 0, new byte[] { 1, 2, 1, 1, 1, 1, 2 });
			this.firstName['7'] = new BarcodeCharacter('7', 0, new byte[] { 1, 2, 1, 1, 2, 1, 1 });
			this.firstName['8'] = new BarcodeCharacter('8', 0, new byte[] { 1, 2, 2, 1, 1, 1, 1 });
			this.firstName['9'] = new BarcodeCharacter('9', 0, new byte[] { 2, 1, 1, 2, 1, 1, 1 });
			this.firstName['-'] = new BarcodeCharacter('-', 0, new byte[] { 1, 1, 1, 2, 2, 1, 1 });
			this.firstName['$'] = new BarcodeCharacter('$', 0, new byte[] { 1, 1, 2, 2, 1, 1, 1 });
			this.firstName[':'] = new BarcodeCharacter(':', 0, new byte[] { 2, 1, 1, 1, 2, 1, 2 });
			this.firstName['/'] = new BarcodeCharacter('/', 0, new byte[] { 2, 1, 2, 1, 1, 1, 2 });
			this.firstName['.'] = new BarcodeCharacter('.', 0, new byte[] { 2, 1, 2, 1, 2, 1, 1 });
			this.firstName['+'] = new BarcodeCharacter('+', 0, new byte[] { 1, 1, 2, 1, 2, 1, 2 });
			this.firstName['A'] = new BarcodeCharacter('A', 0, new byte[] { 1, 1, 2, 2, 1, 2, 1 });
			this.firstName['B'] = new BarcodeCharacter('B', 0, new byte[] { 1, 2, 1, 2, 1, 1, 2 });
		}
	}
}
