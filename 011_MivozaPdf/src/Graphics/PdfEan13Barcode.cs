using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents EAN13 1D barcode.
    /// </summary>
    public class PdfEan13Barcode : PdfEanBarcode
    {
        #region Construction

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfEan13Barcode class.
        /// </summary>
        public PdfEan13Barcode()
            : base()
        {

        }

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfEan13Barcode class.
        /// </summary>
        /// <param name="data">The data to encode.</param>
        /// <exception cref="System.ArgumentOutOfRangeException">The data to encode is null or empty.</exception>
        /// <exception cref="System.ArgumentOutOfRangeException">Invalid characters in data to encode.</exception>
        public PdfEan13Barcode(string data)
            : base(data)
        {

        }

        #endregion Construction

        #region Protected Methods

        /// <summary>
        /// Initialize core members.
        /// </summary>
        protected override void Initialize()
        {
            base.Initialize();
            this.separateCheckDigit = false;
            this.splitData = true;
            // Twelve data digits are required; the thirteenth is the check digit added by
            // GetBarcodeText.
            this.requiredLength = new int[1] { 12 };
            this.groupEncodeCount = 6;
            // Six digits are shown on each side of the centre, and the leading digit is drawn
            // apart outside the bars.
            this.groupDisplayCount = 6;
        }

        #endregion Protected Methods
    }
}
