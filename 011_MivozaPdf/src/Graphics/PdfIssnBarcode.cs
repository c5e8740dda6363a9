using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the ISSN Barcode.
    /// </summary>
    public class PdfIssnBarcode : PdfEanBarcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIssnBarcode"/> class.
        /// </summary>
        public PdfIssnBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfIssnBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfIssnBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            base.Initialize();

            // The check digit is encoded in the main digit group rather than set apart.
            this.separateCheckDigit = false;
            this.splitData = true;

            // Nine digits follow the 977 prefix, giving twelve before the check digit.
            this.requiredLength = new int[] { 9 };
            this.groupEncodeCount = 6;
            this.groupDisplayCount = 6;
        }

        protected override string GetDataPrefix()
        {
            // Prepended to the user's data before encoding.
            return "977";
        }
    }
}
