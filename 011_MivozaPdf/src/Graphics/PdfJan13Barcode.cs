using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the JAN13 Barcode.
    /// </summary>
    public class PdfJan13Barcode : PdfEanBarcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfJan13Barcode"/> class.
        /// </summary>
        public PdfJan13Barcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfJan13Barcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfJan13Barcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            base.Initialize();

            // The check digit is encoded in the main digit group rather than set apart.
            this.separateCheckDigit = false;
            this.splitData = true;

            // Ten digits here because the prefix has two digits, keeping the total at twelve
            // before the check digit.
            this.requiredLength = new int[] { 10 };
            this.groupEncodeCount = 6;
            this.groupDisplayCount = 6;
        }

        protected override string GetDataPrefix()
        {
            // Prepended to the user's data before encoding.
            return "49";
        }
    }
}
