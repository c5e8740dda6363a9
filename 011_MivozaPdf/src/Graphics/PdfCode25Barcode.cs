/*
 * Measures and draws digit-only barcodes whose symbols alternate bars and gaps, each either narrow
 * or wide. Initialize sets start 'þ', stop 'ÿ', the digit table and a default wide-to-narrow ratio
 * of 3. GetSymbolWidth and DrawSymbol both read the patterns through that ratio, so measured and
 * drawn widths agree. GetCheckSumSymbols derives a single check digit from the data using
 * alternating weights of 3 and 1.
 */
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    public class PdfCode25Barcode : Pdf1DBarcode
    {
        /// <summary>
        /// The width of a wide element in narrow-bar units; DrawSymbol draws any pattern entry
        /// above 1 at this width, whatever the entry's value.
        /// </summary>
        protected double wideToNarrowRatio;

        public PdfCode25Barcode()
        {
        }

        public PdfCode25Barcode(string data)
            : base(data)
        {
        }

        public double WideToNarrowRatio
        {
            get
            {
                return this.wideToNarrowRatio;
            }
            set
            {
                this.wideToNarrowRatio = value;
            }
        }

        protected override void Initialize()
        {
            this.startSymbol = 'þ';
            this.stopSymbol = 'ÿ';
            this.allowedSymbols = "0123456789";
            this.wideToNarrowRatio = 3.0;
            // Each digit has nine entries, with bars at even indices and gaps at odd ones as
            // DrawSymbol reads them; 3 marks a wide element and 1 a narrow one. The values 0 to 9
            // equal the digits.
            firstName['0'] = new BarcodeCharacter('0', 0, new byte[]{1, 1, 1, 1, 3, 1, 3, 1, 1});
            firstName['1'] = new BarcodeCharacter('1', 1, new byte[]{3, 1, 1, 1, 1, 1, 1, 1, 3});
            firstName['2'] = new BarcodeCharacter('2', 2, new byte[]{1, 1, 3, 1, 1, 1, 1, 1, 3});
            firstName['3'] = new BarcodeCharacter('3', 3, new byte[]{3, 1, 3, 1, 1, 1, 1, 1, 1});
            firstName['4'] = new BarcodeCharacter('4', 4, new byte[]{1, 1, 1, 1, 3, 1, 1, 1, 3});
            firstName['5'] = new BarcodeCharacter('5', 5, new byte[]{3, 1, 1, 1, 3, 1, 1, 1, 1});
            firstName['6'] = new BarcodeCharacter('6', 6, new byte[]{1, 1, 3, 1, 3, 1, 1, 1, 1});
            firstName['7'] = new BarcodeCharacter('7', 7, new byte[]{1, 1, 1, 1, 1, 1, 3, 1, 3});
            firstName['8'] = new BarcodeCharacter('8', 8, new byte[]{3, 1, 1, 1, 1, 1, 3, 1, 1});
            firstName['9'] = new BarcodeCharacter('9', 9, new byte[]{1, 1, 3, 1, 1, 1, 3, 1, 1});
            // Start and stop have five entries each and value 0.
            firstName['þ'] = new BarcodeCharacter('þ', 0, new byte[]{3, 1, 3, 1, 1});
            firstName['ÿ'] = new BarcodeCharacter('ÿ', 0, new byte[]{3, 1, 1, 1, 3});
        }

        protected internal override char[] GetCheckSumSymbols()
        {
            if (this.enableCheckSum)
            {
                var checkSum = new char[1];
                int sum = 0;
                // The weights alternate, starting with 3 on the rightmost digit.
                bool weightThree = true;
                for (int i = this.data.Length - 1; i >= 0; i--)
                {
                    int weight = weightThree ? 3 : 1;
                    // Subtracting 48, the code of '0', turns the digit char into its number.
                    int digit = this.data[i] - 48;
                    sum = sum + digit * weight;
                    weightThree = !weightThree;
                }

                // A sum that is already a multiple of 10 needs check digit 0; without this branch,
                // 10 - 0 would give the char that follows '9'.
                if (sum % 10 == 0)
                {
                    checkSum[0] = '0';
                }
                else
                {
                    // For "123": 3*3 + 2*1 + 1*3 = 14, and 10 - 4 = 6 gives '6'.
                    checkSum[0] = (char)(48 + (10 - sum % 10));
                }

                return checkSum;
            }

            return null;
        }

        internal override double GetSymbolWidth(char symbol)
        {
            BarcodeCharacter symbolInfo = this.firstName[symbol];
            // An unknown symbol measures 0, which matches DrawSymbol drawing nothing for it.
            if (symbolInfo == null)
            {
                return 0;
            }

            return symbolInfo.GetWidth(this.wideToNarrowRatio);
        }

        /// <summary>
        /// Draws one symbol starting at x, taken relative to this.left, and returns how far it
        /// advanced so the caller can place the next symbol.
        /// </summary>
        internal override double DrawSymbol(char symbol, double x, double y, double height, double narrowBarWidth)
        {
            BarcodeCharacter symbolInfo = this.firstName[symbol];
            double startX = x;
            x = this.left + x;
            if (symbolInfo != null)
            {
                for (int i = 0; i < symbolInfo.Pattern.Length; i++)
                {
                    if (i % 2 == 0)
                    {
                        if (symbolInfo.Pattern[i] > 1)
                        {
                            // The bar is painted barWidthReduction narrower and shifted right by
                            // half of that, so it stays centred in its slot while x still advances
                            // the full slot. With narrow 1, ratio 3 and reduction 0.2, a wide bar
                            // is painted at x + 0.1 with width 2.8, and x moves 3.
                            this.painter.BuildNode(x + this.barWidthReduction / 2, y, narrowBarWidth * this.wideToNarrowRatio - this.barWidthReduction, height, this.barColor);
                            x += narrowBarWidth * this.wideToNarrowRatio;
                        }
                        else
                        {
                            this.painter.BuildNode(x + this.barWidthReduction / 2, y, narrowBarWidth - this.barWidthReduction, height, this.barColor);
                            x += narrowBarWidth;
                        }
                    }
                    else if (symbolInfo.Pattern[i] > 1)
                    {
                        x += narrowBarWidth * this.wideToNarrowRatio;
                    }
                    else
                    {
                        x += narrowBarWidth;
                    }
                }
            }

            // The advance leaves out this.left and the starting x. For '0' at ratio 3 it is 13
            // narrow widths, and for an unknown symbol it is 0.
            return x - this.left - startX;
        }
    }
}
