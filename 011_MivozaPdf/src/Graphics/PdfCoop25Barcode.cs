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
            // Start and stop use characters outside allowedSymbols, so they can key the pattern
            // table without clashing with data digits.
            this.startSymbol = 'þ';
            this.stopSymbol = 'ÿ';
            this.allowedSymbols = "0123456789";

            // A pattern element of 2 is drawn at twice the width of an element of 1.
            this.wideToNarrowRatio = 2d;

            // Every digit pattern has five elements with exactly two wide ones; '0' is wide, wide,
            // narrow, narrow, narrow.
            this.firstName['0'] = new DomainProvider('0', 0, new byte[] { 2, 2, 1, 1, 1 });
            this.firstName['1'] = new DomainProvider('1', 1, new byte[] { 1, 1, 1, 2, 2 });
            this.firstName['2'] = new DomainProvider('2', 2, new byte[] { 1, 1, 2, 1, 2 });
            this.firstName['3'] = new DomainProvider('3', 3, new byte[] { 1, 1, 2, 2, 1 });
            this.firstName['4'] = new DomainProvider('4', 4, new byte[] { 1, 2, 1, 1, 2 });
            this.firstName['5'] = new DomainProvider('5', 5, new byte[] { 1, 2, 1, 2, 1 });
            this.firstName['6'] = new DomainProvider('6', 6, new byte[] { 1, 2, 2, 1, 1 });
            this.firstName['7'] = new DomainProvider('7', 7, new byte[] { 2, 1, 1, 1, 2 });
            this.firstName['8'] = new DomainProvider('8', 8, new byte[] { 2, 1, 1, 2, 1 });
            this.firstName['9'] = new DomainProvider('9', 9, new byte[] { 2, 1, 2, 1, 1 });

            // The start and stop patterns have three elements, not five, and carry value 0.
            this.firstName['þ'] = new DomainProvider('þ', 0, new byte[] { 2, 1, 2 });
            this.firstName['ÿ'] = new DomainProvider('ÿ', 0, new byte[] { 1, 2, 2 });
        }
    }
}
