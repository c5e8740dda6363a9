namespace Mivoza.Pdf.Graphics
{
    using System;
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Pcl;

    /// <summary>
	/// Represents PNG image.
	/// </summary>
	public class PdfPngImage : PdfImage
	{
		/// <summary>
		/// Constructs image from given stream of PNG image.
		/// </summary>
		/// <param name="stream">The input stream.</param>
		public PdfPngImage(Stream stream)
			: base()
		{
            this.LoadImage(stream);
		}

        private void LoadImage(Stream stream)
        {
            PngDecoder decoder = new PngDecoder();
            decoder.Read(stream);
            // The decoder's stream replaces the one made by the base constructor.
            this.ImageObject = decoder.CreateImage();
            
            var r = Guid.NewGuid().ToString("N").ToUpper();
            this.ImageObject[PdfNames.Name] = new PdfCosName("/Image_" + r);
            // The field is set directly so the ColorSpace entry the decoder wrote into the stream
            // is left unchanged.
            this.colorSpace = PdfColorSpace.CreateFromCosColorSpace(this.ImageObject[PdfNames.ColorSpace]);
        }

        /// <summary>
        /// Gets width of the image in pixels.
        /// </summary>
        public override int Width
        {
            get
            {
                return this.ImageObject.GetKeyValueAsInteger("/Width", 0);
            }
            set
            {
                if (value <= 0)
                    throw new ArgumentOutOfRangeException("Width", "Width cannot be less than or equal to zero.");
                this.ImageObject[PdfNames.Width] = new PdfCosNumber((double)value);
            }
        }

        /// <summary>
        /// Gets height of the image in pixels.
        /// </summary>
        public override int Height
        {
            get
            {
                return this.ImageObject.GetKeyValueAsInteger("/Height", 0);
            }
            set
            {
                if (value <= 0)
                    throw new ArgumentOutOfRangeException("Height", "Height cannot be less than or equal to zero.");
                this.ImageObject[PdfNames.Height] = new PdfCosNumber((double)value);
            }
        }
    }
}
