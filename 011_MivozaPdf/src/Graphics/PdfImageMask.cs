namespace Mivoza.Pdf.Graphics
{
	using Mivoza.Pdf.Core.Cos;

	/// <summary>
	/// Represents a base class for image masks.
	/// </summary>
	public abstract class PdfImageMask
	{
		/// <summary>
		/// Constructs image mask.
		/// </summary>
		public PdfImageMask()
		{
		}

        #region methods

        /// <summary>
        /// Builds the PDF object that represent the mask (color or stencil)
        /// </summary>
        /// <returns>The PDF object that represent the mask (valid options are PdfCosStream or PdfCosArray)</returns>
        internal virtual PdfCosObject CreateMaskObject()
        {
            // The base mask builds nothing. A null result makes the image's Mask setter store the
            // mask but write no Mask or SMask entry.
            return null;
        }

	    #endregion
    }
}
