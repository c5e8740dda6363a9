/*
 * Sets up a Code 25 variant for digits only. Initialize replaces the base setup without calling
 * it, and sets its own start and stop symbols, a wide-to-narrow ratio of 2 and element patterns
 * for each digit and for the start and stop symbols.
 */
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    public class PdfCoop25Barcode : PdfCode25Barcode
    {
        public PdfCoop25Barcode()
            : base()
        {
        }

        public PdfCoop25Barcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            this.startSymbol = 'þ';
            this.stopSymbol = 'ÿ';
            this.allowedSymbols = "0123456789";

            this.wideToNarrowRatio = 2d;

            // Each digit has five elements, exactly two of them marked 2, and its own value as the
            // second argument; for example, '5' is 1,2,1,2,1.
            this.firstName['0'] = new BarcodeCharacter('0', 0, new byte[] { 2, 2, 1, 1, 1 });
            this.firstName['1'] = new BarcodeCharacter('1', 1, new byte[] { 1, 1, 1, 2, 2 });
            this.firstName['2'] = new BarcodeCharacter('2', 2, new byte[] { 1, 1, 2, 1, 2 });
            this.firstName['3'] = new BarcodeCharacter('3', 3, new byte[] { 1, 1, 2, 2, 1 });
            this.firstName['4'] = new BarcodeCharacter('4', 4, new byte[] { 1, 2, 1, 1, 2 });
            this.firstName['5'] = new BarcodeCharacter('5', 5, new byte[] { 1, 2, 1, 2, 1 });
            this.firstName['6'] = new BarcodeCharacter('6', 6, new byte[] { 1, 2, 2, 1, 1 });
            this.firstName['7'] = new BarcodeCharacter('7', 7, new byte[] { 2, 1, 1, 1, 2 });
            this.firstName['8'] = new BarcodeCharacter('8', 8, new byte[] { 2, 1, 1, 2, 1 });
            this.firstName['9'] = new BarcodeCharacter('9', 9, new byte[] { 2, 1, 2, 1, 1 });

            // The start and stop symbols have three elements each, two of them marked 2, and both
            // carry the value 0.
            this.firstName['þ'] = new BarcodeCharacter('þ', 0, new byte[] { 2, 1, 2 });
            this.firstName['ÿ'] = new BarcodeCharacter('ÿ', 0, new byte[] { 1, 2, 2 });
        }
    }
}
