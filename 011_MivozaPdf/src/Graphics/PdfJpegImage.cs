/*
 * Turns JPEG data into a PDF image stream that keeps the compressed bytes under the DCTDecode
 * filter. LoadImage stores the bytes, then reads only the JPEG header from that same stream to set
 * size, orientation, the Decode array and the color space. The Width and Height overrides validate
 * these values and store them as dictionary entries.
 */
namespace Mivoza.Pdf.Graphics
{
	using System;
	using System.IO;
	using Mivoza.Pdf.Core;
	using Mivoza.Pdf.Core.Cos;
	using Mivoza.Pdf.Pcl;

	/// <summary>
	/// Represents JPEG image.
	/// </summary>
	public class PdfJpegImage : PdfImage
	{
		/// <summary>
		/// Constructs image from given stream of JPEG image.
		/// </summary>
		/// <param name="stream">The input stream.</param>
		public PdfJpegImage(Stream stream)
			: base()
		{
			this.LoadImage(stream);
		}

		private void LoadImage(Stream stream)
		{
			// Replaces the stream built by the base constructor, so Subtype has to be set again;
			// every later key, including those written by the ColorSpace setter, lands on this
			// stream.
			this.ImageObject = new PdfCosStream();
			this.ImageObject[PdfNames.Subtype] = PdfNames.Image;
            PdfBlockStream inputStream = stream as PdfBlockStream;
            // A PdfBlockStream is used without copying, so the caller and this image share its
            // bytes.
            if (inputStream != null) // if input stream is block then reuse it
            {
                this.ImageObject.InternalStream = inputStream;
            }
            else
            {
                byte[] buffer = new byte[65536];
                this.ImageObject.InternalStream = new PdfBlockStream();
                int length = stream.Read(buffer, 0, buffer.Length);
                while (length > 0)
                {
                    this.ImageObject.InternalStream.Write(buffer, 0, length);
                    length = stream.Read(buffer, 0, buffer.Length);
                }
                // Rewound after copying so the decoder below reads the header from the first byte.
                this.ImageObject.InternalStream.Position = 0;
            }                        
			this.ImageObject[PdfNames.Filter] = PdfNames.DCTDecode;
			JpegDecoder decoder = new JpegDecoder(this.ImageObject.InternalStream);
			decoder.ReadHeader();
            int defaultDecodeValue = 0;
            int defaultAdvanceValue = 1;
            // Decode holds one pair per component, normally 0 1 (e.g. [0 1 0 1 0 1] for three
            // components), but 1 0 for each of four components when the Adobe marker is present.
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
			// The setters reject values of zero or less, so a header with a zero dimension makes
			// construction throw.
			this.Width = decoder.Width;
			this.Height = decoder.Height;
			this.ImageObject[PdfNames.BitsPerComponent] = new PdfCosNumber(8);
			// Other component counts leave ColorSpace null and the dictionary without a ColorSpace
			// entry.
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
    }
}
