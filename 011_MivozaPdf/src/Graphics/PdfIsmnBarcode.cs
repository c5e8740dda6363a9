using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the ISMN Barcode.
    /// </summary>
    public class PdfIsmnBarcode : PdfEanBarcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIsmnBarcode"/> class.
        /// </summary>
        public PdfIsmnBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIsmnBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfIsmnBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            base.Initialize();

            // The check digit is encoded in the main digit group rather than set apart.
            this.separateCheckDigit = false;
            this.splitData = true;

            // Nine digits follow the 979 prefix, giving twelve before the check digit.
            this.requiredLength = new int[] { 9 };
            this.groupEncodeCount = 6;
            this.groupDisplayCount = 6;
        }

        protected override string GetDataPrefix()
        {
            // Prepended to the user's data before encoding.
            return "979";
        }
    }
}
