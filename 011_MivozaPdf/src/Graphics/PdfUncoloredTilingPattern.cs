using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Uncolored tiling pattern.
    /// </summary>
    public class PdfUncoloredTilingPattern : PdfTilingPattern
    {
        #region Construction

        /// <summary>
        /// Initializes a new instance of the PdfUncoloredTilingPattern class.
        /// </summary>
        public PdfUncoloredTilingPattern(double width, double height)
            : base(width, height)
        {
            // PaintType 2 marks the tile as uncolored, so its color has to be given when the
            // pattern is applied, not inside the tile content.
            PatternContainer.ContentStreamContainer[PdfNames.PaintType] = new PdfCosNumber(2);
        }

        #endregion
    }
}
