/*
 * Wraps a JPEG source stream as a PDF image under the DCTDecode filter without copying its bytes.
 * The source is held by a CallbackStream that becomes the image object, and WriteImageData is
 * attached to its writeData event to pass the data through the document's security handler.
 * LoadImage reads only the JPEG header, then rewinds the source so the data is still there to be
 * written later.
 */
namespace Mivoza.Pdf.Graphics
{
    using System;
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Pcl;

    /// <summary>
    /// Represents PCL XL JPEG image.
    /// </summary>
    public class PdfXLJpegImage : PdfImage
    {
        /// <summary>
        /// Constructs image from given stream of JPEG image.
        /// </summary>
        /// <param name="stream">The input stream.</param>        
        public PdfXLJpegImage(Stream stream)
			: this(stream, false)
        {
        }

        /// <summary>
        /// Constructs image from given stream of JPEG image.
        /// </summary>
        /// <param name="stream">The input stream.</param>
        /// <param name="disposeStream">Indicates that the stream shoud be disposed upon return.</param>
        public PdfXLJpegImage(Stream stream, bool disposeStream)
            : base()
        {
            // Checked here because LoadImage reads Position from the stream before anything else.
            if (stream == null)
                throw new ArgumentNullException("stream");

            this.LoadImage(stream, disposeStream);
        }

        private void LoadImage(Stream stream, bool disposeStream)
        {
            // The start offset is saved because the header read below advances the source; the
            // source must be seekable for Position to be set back.
            long offset = stream.Position;
            var currentStream = new CallbackStream(stream, disposeStream);
			currentStream.writeData += new ClientLayout(this.WriteImageData);
			// The CallbackStream replaces the base constructor's stream, so Subtype is set again;
			// disposeStream is handed to it rather than acted on here.
			this.ImageObject = currentStream;
			this.ImageObject[PdfNames.Subtype] = PdfNames.Image;			
			this.ImageObject[PdfNames.Filter] = PdfNames.DCTDecode;
			
            JpegDecoder decoder = new JpegDecoder(stream);
			decoder.ReadHeader();
            stream.Position = offset;
            int defaultDecodeValue = 0;
            int defaultAdvanceValue = 1;
            // Same Decode rule as PdfJpegImage: 0 1 per component (e.g. [0 1] for gray), switched
            // to 1 0 for four components with an Adobe marker.
            if (decoder.HasAdobeMarker && decoder.ComponentCount == 4)
            {
                defaultDecodeValue = 1;
                defaultAdvanceValue = 0;
            }
			PdfCosArray decodeArray = new PdfCosArray();
			for (int i = 0; i < decoder.ComponentCount; i++)
            {
                decodeArray.Add(new PdfCosNumber((double)defaultDecodeValue));
                decodeArray.Add(new PdfCosNumber((double)defaultAdvanceValue));
            }
			this.ImageObject[PdfNames.Decode] = decodeArray;
			this.Orientation = (ImageOrientation)decoder.Orientation;
			// The overridden setters throw for values of zero or less, so a zero header dimension
			// fails construction.
			this.Width = decoder.Width;
			this.Height = decoder.Height;
			this.ImageObject[PdfNames.BitsPerComponent] = new PdfCosNumber(8);
			// Counts other than 1, 3 or 4 leave no color space set.
			switch (decoder.ComponentCount)
			{
				case 1:
					this.ColorSpace = new PdfGrayColorSpace();
					break;
				case 3:
					this.ColorSpace = new PdfRgbColorSpace();
					break;
				case 4:
					this.ColorSpace = new PdfCmykColorSpace();
					break;
			}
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

		/// <summary>
		/// Hands commandLength bytes of input to the security handler's EncryptStream, with the
		/// SaveContext's document stream as target.
		/// </summary>
		private void WriteImageData(System.IO.Stream input, SaveContext commandInfo, long commandLength)
		{
			commandInfo.SecurityHandler.EncryptStream(input, commandInfo.DocumentStream, (int)commandLength, 0);
		}
    }
}
