namespace Mivoza.Pdf.Graphics
{
	using System;
	using Mivoza.Pdf.Core.Cos;

	/// <summary>
	/// Represents image soft mask.
	/// </summary>
	public class PdfSoftMask : PdfStencilMask
	{
		/// <summary>
		/// Constructs soft mask from given image.
		/// </summary>
		/// <param name="sourceImage">The source image object.</param>
		public PdfSoftMask(PdfImage sourceImage)
			: base()
		{
			// The protected base constructor is used on purpose, so the stencil checks and the
			// ImageMask flag are skipped.
			if (sourceImage == null)
				throw new ArgumentNullException("Source image cannot be null.");

			if (sourceImage.ColorSpace == null)
				throw new ArgumentNullException("Source image colorspace cannot be null.");

			// Only one-component 8-bit images are accepted; a soft mask holds 8-bit gray values.
			if (sourceImage.BitsPerComponent != 8 || sourceImage.ColorSpace.ColorComponentCount != 1)
				throw new ArgumentOutOfRangeException("sourceImage", "Soft masks can be created only from 8bpp images.");

			sourceImage.ColorSpace = new PdfGrayColorSpace(); // Mask images are 8-bit gray image object.
			// This is the source image's own stream. It is not flagged as ImageMask, and the
			// image's Mask setter stores it under SMask.
			this.maskObject = sourceImage.ImageObject;
		}
	}
}
