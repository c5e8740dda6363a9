using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the KIX(Royal Dutch Post) Barcode.
    /// </summary>
    public class PdfKixBarcode : PdfRm4sccBarcode
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfKixBarcode"/> class.
        /// </summary>
        public PdfKixBarcode()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfKixBarcode"/> class.
        /// </summary>
        /// <param name="data">Data that is represented by this barcode.</param>
        public PdfKixBarcode(string data)
            : base(data)
        {
        }

        protected override void Initialize()
        {
            base.Initialize();

            // The null character disables the start and stop symbols inherited from the RM4SCC
            // barcode.
            startSymbol = '\0';
            stopSymbol = '\0';
        }

        protected internal override Char[] GetCheckSumSymbols()
        {
            // No check symbol is added, whatever enableCheckSum holds.
            return null;
        }
    }
}
