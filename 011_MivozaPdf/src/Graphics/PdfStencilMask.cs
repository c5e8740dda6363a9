namespace Mivoza.Pdf.Graphics
{
	using System;
	using Mivoza.Pdf.Core;
	using Mivoza.Pdf.Core.Cos;

	/// <summary>
	/// Represents stencil mask.
	/// </summary>
	public class PdfStencilMask : PdfImageMask
	{
		/// <summary>
		/// Represents Mask CosObject.
		/// </summary>
		protected PdfCosStream maskObject;

		/// <summary>
		/// Constructs stencil mask.
		/// </summary>
		protected PdfStencilMask()
			: base()
		{
		}

		/// <summary>
		/// Constructs stencil mask from given image.
		/// </summary>
		/// <param name="sourceImage">The source image object.</param>
		public PdfStencilMask(PdfImage sourceImage)
			: base()
		{
			// The message text is passed as the parameter name, which is the value this exception
			// reports.
			if (sourceImage == null)
				throw new ArgumentNullException("Source image cannot be null.");

			if (sourceImage.ColorSpace == null)
				throw new ArgumentNullException("Source image colorspace cannot be null.");

			// Only a total of one bit per pixel is accepted, meaning one component at 1 bit. So an
			// 8-bit gray image or a 1-bit RGB image is refused.
			if ((sourceImage.BitsPerComponent * sourceImage.ColorSpace.ColorComponentCount) != 1)
				throw new ArgumentOutOfRangeException("image", "Stencil masks can be created only from 1bpp images.");

			// These lines change the source image itself, so after this the image is a stencil
			// mask. The mask keeps the image's own stream, not a copy.
			sourceImage.ColorSpace = new PdfGrayColorSpace(); // Mask images are 1-bit gray image object.
			sourceImage.ImageObject[PdfNames.ImageMask] = new PdfCosBoolean(true); // Mark as image mask.
			maskObject = sourceImage.ImageObject;
		}

		#region methods

		/// <summary>
		/// Builds the PDF object that represent the mask (color or stencil)
		/// </summary>
		/// <returns>The PDF object that represent the mask (valid options are PdfCosStream or PdfCosArray)</returns>
		internal override PdfCosObject CreateMaskObject()
		{
			return this.maskObject;
		}

		#endregion
	}
}
