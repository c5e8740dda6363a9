/*
 * Holds the properties and pixel data of an image taken from a PDF and writes that data out as
 * stored bytes, TIFF or PNG, or zeroes rectangular regions of its pixel buffer. Save writes the
 * stored stream as is for Raw or Native, and otherwise passes it (re-decoded first for JPEG) to
 * SaveTiff or SavePng, which pick the encoder settings, convert colors and add alpha. PrintMethod
 * walks the rows of a rectangle and calls DisposeLine for each row, which picks a ClearBits method
 * by bits per pixel and writes zeros straight into the PdfMemoryStream buffer behind imageData.
 * Setting ImageCorners also recomputes DisplayWidth and DisplayHeight.
 */
using System;
using System.ComponentModel;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Core.Filters;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Imaging.Png;
using Mivoza.Pdf.Imaging.Tiff;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// Specifies embedded image data.
	/// </summary>
	public class PdfVisualImage
	{
		#region Constructor

		internal PdfVisualImage()
		{
		}

        /// <summary>
        /// Initializes copy of the <see cref="Mivoza.Pdf.Content.PdfVisualImage">PdfVisualImage</see> class.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfVisualImage(PdfVisualImage source)
		{
			// The dictionary, the corners array, the color space and the chroma key array are
			// assigned, not duplicated, so this copy and its source share them. Only imageData
			// goes through Clone.
			this.imageDictionary = source.imageDictionary;
			this.isImageMask = source.isImageMask;
			this.imageFormat = source.imageFormat;
			this.width = source.width;
			this.height = source.height;
			this.displayWidth = source.displayWidth;
			this.displayHeight = source.displayHeight;
			this.dpiX = source.dpiX;
			this.dpiY = source.dpiY;
			this.imageID = source.imageID;
			this.imageCorners = source.imageCorners;
			this.imageData = source.imageData != null ? source.imageData.Clone() : null;
			this.bitsPerComponent = source.bitsPerComponent;
			this.colorSpace = source.colorSpace;
            this.chromaKeyMask = source.chromaKeyMask;

            // A soft mask is copied through this same constructor, so the nested mask gets its own
            // cloned imageData too.
            if (source.mask != null)
            {
                this.mask = new PdfVisualImage(source.mask);
            }
        }

        #endregion

		#region Public Properties

		/// <summary>
		/// Gets image stream dictionary.
		/// </summary>
		internal PdfCosStream ClearPartition
		{
			get { return this.imageDictionary; }
            set { this.imageDictionary = value; }
		}

		/// <summary>
		/// Gets the flag indicating whether this image is image mask.
		/// Image mask is 1 bit-per-pixel image where 0 bits represent "paint with color", 1 bits are "don't paint".
		/// </summary>
		public bool IsImageMask
		{
			get 
            { 
                return this.isImageMask; 
            }
			internal set 
            { 
                this.isImageMask = value; 
            }
		}

        /// <summary>
        /// Gets the flag indicating whether interpolation is possible.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool Interpolate
		{
			get
			{
				bool interpolate = false;

				// A missing /Interpolate entry, or one that is not a boolean, leaves the result
				// false.
				PdfCosBoolean interpolateValue = this.imageDictionary[Core.PdfNames.Interpolate] as PdfCosBoolean;
				if (interpolateValue != null)
				{
					interpolate = interpolateValue.Value;
				}

				return interpolate;
			}
		}

		/// <summary>
		/// Get image format.
		/// </summary>
		public PdfVisualImageFormat ImageFormat
		{
			get 
            { 
                return this.imageFormat; 
            }
			internal set 
            { 
                this.imageFormat = value; 
            }
		}

        /// <summary>
        /// Get the original image width in pixels.
        /// </summary>
        public int Width
		{
			get 
            { 
                return this.width; 
            }
			internal set 
            { 
                this.width = value; 
            }
		}

		/// <summary>
		/// Gets the original image height in pixels.
		/// </summary>
		public int Height
		{
			get 
            { 
                return this.height; 
            }
			internal set 
            { 
                this.height = value; 
            }
		}

		/// <summary>
		/// Gets the image width in page units (1/72th of an inch).
		/// </summary>
		public double DisplayWidth
		{
			get 
            { 
                return this.displayWidth; 
            }
			internal set 
            { 
                this.displayWidth = value; 
            }
		}

		/// <summary>
		/// Gets the image height in page units (1/72th of an inch).
		/// </summary>
		public double DisplayHeight
		{
			get 
            { 
                return this.displayHeight; 
            }
			internal set 
            { 
                this.displayHeight = value; 
            }
		}

		/// <summary>
		/// Gets the image horizontal resolution. 
		/// </summary>
		public double DpiX
		{
			get 
            { 
                return this.dpiX; 
            }
			internal set 
            { 
                this.dpiX = value; 
            }
		}

		/// <summary>
		/// Gets the image vertical resolution. 
		/// </summary>
		public double DpiY
		{
			get 
            { 
                return this.dpiY; 
            }
			internal set 
            { 
                this.dpiY = value; 
            }
		}

        /// <summary>
        /// Gets the image identifier.
        /// </summary>
        public string ImageID
		{
			get 
            { 
                return this.imageID; 
            }
			internal set 
            { 
                this.imageID = value; 
            }
		}

        /// <summary>
        /// Gets the coordinates of the image's corners in page units (1/72th of an inch, 0.3527 mm).
        /// </summary>
        public PdfPoint[] ImageCorners
		{
			get 
            { 
                return this.imageCorners; 
            }
            internal set 
            { 
                this.imageCorners = value;

                // Width is the distance from corner 0 to corner 1 and height is the distance from
                // corner 0 to corner 3, so rotated placements still give true side lengths. For
                // example, corners (0,0),(200,0),(200,100),(0,100) give 200 by 100. The array
                // needs at least four points, and corner 2 is not read.
                this.displayWidth = Math.Sqrt((this.imageCorners[0].X - this.imageCorners[1].X) * (this.imageCorners[0].X - this.imageCorners[1].X) + (this.imageCorners[0].Y - this.imageCorners[1].Y) * (this.imageCorners[0].Y - this.imageCorners[1].Y));
                this.displayHeight = Math.Sqrt((this.imageCorners[0].X - this.imageCorners[3].X) * (this.imageCorners[0].X - this.imageCorners[3].X) + (this.imageCorners[0].Y - this.imageCorners[3].Y) * (this.imageCorners[0].Y - this.imageCorners[3].Y));
            }
		}

        /// <summary>
        /// Gets the image stream.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfStream ImageStream
		{
			get 
            { 
                return this.imageData; 
            }
			set 
            { 
                this.imageData = value; 
            }
		}

		/// <summary>
		/// Gets image soft mask (alpha).
		/// </summary>
		public PdfVisualImage Mask
		{
			get 
            { 
                return this.mask; 
            }
			internal set 
            { 
                this.mask = value; 
            }
		}

		/// <summary>
		/// Gets image color key mask. 
		/// </summary>
		public int[] ChromaKeyMask
		{
			get 
            { 
                return this.chromaKeyMask; 
            }
			internal set 
            { 
                this.chromaKeyMask = value; 
            }
		}

		/// <summary>
		/// Gets number of bits per image pixel component.
		/// </summary>
		public int BitsPerComponent
		{
			get 
            { 
                return this.bitsPerComponent; 
            }
			internal set 
            { 
                this.bitsPerComponent = value; 
            }
		}

		/// <summary>
		/// Gets image color space.
		/// </summary>
		public PdfColorSpace ColorSpace
		{
			get 
            { 
                return this.colorSpace; 
            }
			internal set 
            { 
                this.colorSpace = value; 
            }
		}

		#endregion

		#region Public Methods

		/// <summary>
		/// Saves image.
		/// </summary>
		/// <param name="stream">Output stream.</param>
		/// <param name="imageSaveFormat">Image save format.</param>
		public void Save(Stream stream, PdfVisualImageSaveFormat imageSaveFormat)
		{
			// Save needs imageData to be set before it is called.
			if (this.imageData == null)
			{
				throw new InvalidOperationException("Image data has not been extracted for this image.");
			}

			// JPEG2000 data is never decoded here, so only Raw (Native) output is allowed for it.
			if (this.imageFormat == PdfVisualImageFormat.Jpeg2000 && imageSaveFormat != PdfVisualImageSaveFormat.Raw && imageSaveFormat != PdfVisualImageSaveFormat.Native)
			{
				throw new InvalidOperationException("JPEG2000 images can be saved only in JPEG2000 format (PdfEmbeddedImageSaveFormat.Native).");
			}

			// Native, like Raw, writes the data as stored.
			if (imageSaveFormat == PdfVisualImageSaveFormat.Raw || imageSaveFormat == PdfVisualImageSaveFormat.Native)
			{
				// The stored bytes go out unchanged, with no decoding or re-encoding.
				this.imageData.WriteTo(stream);
			}
			else
			{
				PdfStream imageStream = this.imageData;

				// JPEG data is stored compressed, so the image dictionary is decoded again and the
				// resulting ImageStream replaces the stored data as the pixel source for TIFF or
				// PNG.
				if (this.imageFormat == PdfVisualImageFormat.Jpeg)
				{
					PdfVisualImage embeddedImage = PdfImageDecoder.ShowTemplate(this.imageDictionary, true);
					imageStream = embeddedImage.ImageStream;
				}

				switch (imageSaveFormat)
				{
					case PdfVisualImageSaveFormat.Raw:
						imageStream.WriteTo(stream);
						break;
					case PdfVisualImageSaveFormat.Tiff:
						this.SaveTiff(imageStream, stream);
						break;
					case PdfVisualImageSaveFormat.Png:
						this.SavePng(imageStream, stream);
						break;
				}
			}

			// Rewinds the stored stream so a later Save or read starts at its beginning.
			this.imageData.Position = 0;
		}

		private void SaveTiff(PdfStream imageStream, Stream outputStream)
		{
			// One-bit gray images, and images with no color space, are compressed with CCITT
			// before they go into the TIFF. All other cases fall through to the general encoder
			// below.
			if (this.bitsPerComponent == 1)
			{
				if (this.colorSpace == null || (this.colorSpace != null && this.colorSpace.Type == PdfColorSpaceType.Gray))
				{
					var encoder = new CcittEncoder(this.width, this.height, imageStream);
					PdfStream encodedStream = encoder.Encode();
					encoder = null;

					// TIFF photometric interpretation 1 means black is zero and 0 means white is
					// zero. The default is 1.
					short photometricInterpretation = 1;

					// An /ImageMask entry decides polarity: true selects 0. Without it, /BlackIs1
					// in /DecodeParms decides it the same way.
					if (this.imageDictionary[Core.PdfNames.ImageMask] != null)
					{
						bool imageMask = this.imageDictionary.GetKeyValueAsBool("/ImageMask", false);
						photometricInterpretation = (short)(imageMask ? 0 : 1);
					}
					else
					{
						PdfCosDictionary decodeParms = this.imageDictionary[Core.PdfNames.DecodeParms] as PdfCosDictionary;
						if (decodeParms != null)
						{
							bool blackIs1 = decodeParms.GetKeyValueAsBool("/BlackIs1", false);
							photometricInterpretation = (short)(blackIs1 ? 0 : 1);
						}
					}

					TiffEncoder imageEncoder = new TiffEncoder(this.width, this.height, encodedStream);
					imageEncoder.BitsPerComponent = this.bitsPerComponent;
					imageEncoder.PhotometricInterpretation = photometricInterpretation;
					imageEncoder.Encode(outputStream);
					return;
				}
			}

			// From here the stream is handed to the encoder uncompressed, and its photometric
			// value follows the color space type.
			TiffEncoder tiffEncoder = new TiffEncoder(this.width, this.height, imageStream);
			tiffEncoder.BitsPerComponent = this.bitsPerComponent;

			switch (this.colorSpace.Type)
			{
				case PdfColorSpaceType.Rgb:
				case PdfColorSpaceType.CalRgb:
					// TIFF values used here: 2 is RGB, 1 is black-is-zero gray, 3 is palette and 5
					// is separated (CMYK).
					tiffEncoder.PhotometricInterpretation = 2;
					break;

				case PdfColorSpaceType.Gray:
				case PdfColorSpaceType.CalGray:
					tiffEncoder.PhotometricInterpretation = 1;
					break;

				case PdfColorSpaceType.Indexed:
					tiffEncoder.PhotometricInterpretation = 3;
					(this.colorSpace as PdfIndexedColorSpace).Init();
					tiffEncoder.Palette = (this.colorSpace as PdfIndexedColorSpace).RgbColorTable;
					break;

				case PdfColorSpaceType.Cmyk:
					tiffEncoder.PhotometricInterpretation = 5;
					break;

				default:
					// Any other color space is converted pixel by pixel to 8-bit RGB. Each pixel
					// reads ColorComponentCount bytes, one byte per component, and scales each to
					// 0..1 by dividing by 255; for example, 128 becomes about 0.502. The result is
					// three bytes per pixel, written as photometric RGB.
					PdfBlockStream imageContent = new PdfBlockStream();
					byte[] rgb = new byte[3];

					byte[] components = new byte[this.colorSpace.ColorComponentCount];
					double[] normalizedComponents = new double[this.colorSpace.ColorComponentCount];
					for (var i = 0; i < this.height; i++)
					{
						for (var j = 0; j < this.width; j++)
						{
							imageStream.Read(components, 0, components.Length);

							for (var k = 0; k < normalizedComponents.Length; k++)
							{
								normalizedComponents[k] = (double)components[k] / 255;
							}

							this.colorSpace.ConvertToRgb(normalizedComponents, 0, rgb, 0);

							imageContent.Write(rgb, 0, 3);
						}
					}

					imageContent.Position = 0;
					tiffEncoder.Input = imageContent;
					tiffEncoder.PhotometricInterpretation = 2;
					break;
			}

			tiffEncoder.Encode(outputStream);
		}

		private void SavePng(PdfStream imageStream, Stream outputStream)
		{
			// Alpha can come from two sources. A soft mask is used only if it has the same width
			// and height and 8 bits per component, and it supplies one byte per pixel. A chroma
			// key needs at least six entries, a minimum and a maximum for each of the first three
			// channels.
			bool hasAlpha = false;

			PdfStream alphaStream = null;
			if (this.mask != null && this.mask.Width == this.Width && this.mask.Height == this.Height && this.mask.BitsPerComponent == 8)
			{
				alphaStream = this.mask.imageData;
				alphaStream.Position = 0;
				hasAlpha = true;
			}

			if (this.chromaKeyMask != null && this.chromaKeyMask.Length >= 6)
			{
				hasAlpha = true;
			}

			// These color spaces, and a missing color space (encoded as gray), go to the PNG
			// encoder directly. Other spaces are converted to RGB in the else branch.
			if (this.colorSpace == null || this.colorSpace.Type == PdfColorSpaceType.Rgb ||
				this.colorSpace.Type == PdfColorSpaceType.CalRgb || this.colorSpace.Type == PdfColorSpaceType.Gray ||
				this.colorSpace.Type == PdfColorSpaceType.CalGray || this.colorSpace.Type == PdfColorSpaceType.Indexed)
			{
				if (this.colorSpace != null)
				{
					if (hasAlpha)
					{
						// An RGBA stream is built only for RGB and CalRGB. Gray and indexed images
						// are encoded without alpha even when hasAlpha is set.
						if (this.colorSpace.Type == PdfColorSpaceType.Rgb || this.colorSpace.Type == PdfColorSpaceType.CalRgb)
						{
							byte[] rgbaPixel = new byte[4];
							imageStream.Position = 0;
							PdfBlockStream rgbaStream = new PdfBlockStream();

							for (int i = 0; i < this.width * this.height; i++)
							{
								imageStream.Read(rgbaPixel, 0, 3);

								if (alphaStream != null)
								{
									// When a usable soft mask exists it takes priority, and the
									// chroma key is not checked.
									rgbaPixel[3] = (byte)alphaStream.ReadByte();
								}
								else
								{
									byte alpha = 255;

									// A pixel is transparent only if every channel falls inside
									// its inclusive range. With key [250,255,250,255,250,255],
									// pixel (252,251,255) gets alpha 0, while (249,251,255) stays
									// at 255.
									if (rgbaPixel[0] >= this.chromaKeyMask[0] && rgbaPixel[0] <= this.chromaKeyMask[1] && rgbaPixel[1] >= this.chromaKeyMask[2] && rgbaPixel[1] <= this.chromaKeyMask[3] && rgbaPixel[2] >= this.chromaKeyMask[4] && rgbaPixel[2] <= this.chromaKeyMask[5])
									{
										alpha = 0;
									}

									rgbaPixel[3] = alpha;
								}

								rgbaStream.Write(rgbaPixel, 0, rgbaPixel.Length);
							}

							rgbaStream.Position = 0;

							// The encoder then reads the four-byte RGBA stream instead of the
							// three-byte source.
							imageStream = rgbaStream;
						}
					}
				}

				PngEncoder imageEncoder = new PngEncoder(this.width, this.height, imageStream);
				imageEncoder.BitsPerComponent = this.bitsPerComponent;
				if (this.colorSpace == null)
				{
					imageEncoder.ColorSpaceType = PdfColorSpaceType.Gray;
				}
				else
				{
					imageEncoder.ColorSpaceType = this.colorSpace.Type;
					if (this.colorSpace.Type == PdfColorSpaceType.Indexed)
					{
						(this.colorSpace as PdfIndexedColorSpace).Init();
						imageEncoder.Palette = (this.colorSpace as PdfIndexedColorSpace).RgbColorTable;
					}
				}

				imageEncoder.Encode(outputStream);
			}
			else
			{
				// Pixels are converted to RGB, with one extra alpha byte from the soft mask when
				// there is one. A chroma key is not applied in this branch.
				PdfBlockStream imageContent = new PdfBlockStream();

				int pixelSize = 3;
				if (alphaStream != null)
				{
					pixelSize++;
				}

				byte[] rgba = new byte[pixelSize];

				byte[] components = new byte[this.colorSpace.ColorComponentCount];
				double[] normalizedComponents = new double[this.colorSpace.ColorComponentCount];

				for (int i = 0; i < this.height; i++)
				{
					for (int j = 0; j < this.width; j++)
					{
						imageStream.Read(components, 0, components.Length);

						for (int k = 0; k < normalizedComponents.Length; k++)
						{
							normalizedComponents[k] = (double)components[k] / 255;
						}

						// ConvertToRgb fills the first three bytes, so a fourth byte stays free
						// for alpha.
						this.colorSpace.ConvertToRgb(normalizedComponents, 0, rgba, 0);

						if (alphaStream != null)
						{
							rgba[3] = (byte)alphaStream.ReadByte();
						}

						imageContent.Write(rgba, 0, rgba.Length);
					}
				}

				imageContent.Position = 0;
				PngEncoder imageEncoder = new PngEncoder(this.width, this.height, imageContent);
				imageEncoder.BitsPerComponent = this.bitsPerComponent;
				imageEncoder.Encode(outputStream);
			}

			// The mask's stream belongs to the mask image, so it is rewound after it has been
			// consumed here.
			if (alphaStream != null)
			{
				alphaStream.Position = 0;
			}
		}

		/// <summary>
		/// Zeroes the whole underlying buffer. This needs imageData to be a PdfMemoryStream.
		/// </summary>
		internal void TestPciture()
		{
			PdfMemoryStream imageStream = this.imageData as PdfMemoryStream;
			Array.Clear(imageStream.Buffer, 0, imageStream.Buffer.Length);
		}

		/// <summary>
		/// Rows top to bottom are inclusive, in pixel units, and each row is cleared from left to
		/// right, also inclusive.
		/// </summary>
		internal void PrintMethod(int left, int top, int right, int bottom)
		{
			for (int i = top; i <= bottom; i++)
			{
				this.DisposeLine(left, right, i);
			}
		}

		internal void DisposeLine(int left, int right, int row)
		{
			// A right value of -1 makes the call do nothing for this row.
			if (right == -1)
			{
				return;
			}

			int swap;

			// Swaps the bounds so the ClearBits methods can always assume left <= right.
			if (right < left)
			{
				swap = right;
				right = left;
				left = swap;
			}

			// Bits per pixel are bits per component times the component count, or times 1 when
			// there is no color space. For example, 8-bit RGB gives 24, 8-bit CMYK gives 32 and a
			// 1-bit mask gives 1. Any other total throws.
			int bitsPerPixel = this.bitsPerComponent * (this.colorSpace != null ? this.colorSpace.ColorComponentCount : 1);

			switch (bitsPerPixel)
			{
				case 1:
					this.ClearBits1(left, right, row);
					break;
				case 8:
					this.ClearBits8(left, right, row);
					break;
				case 24:
					this.ClearBits24(left, right, row);
					break;
				case 32:
					this.ClearBits32(left, right, row);
					break;
				default:
					throw new PdfUnsupportedDataException("Image format not supported for redaction.");
			}
		}

		private void ClearBits1(int left, int right, int row)
		{
			PdfMemoryStream imageStream = this.imageData as PdfMemoryStream;

			// Rows are padded to whole bytes, and the first pixel sits in the high bit. For
			// example, with width 20, left 3, right 13 and row 2: there are 3 bytes per row, the
			// offset is 6 and the bit offset is 3. The first mask clears 5 bits and keeps the top
			// 3. The 6 bits left over take no whole byte, and the last mask ~(255<<2) keeps only
			// the low 2 bits of byte 7.
			int bitCount = right - left + 1;

			int bytesPerRow = (this.width + 7) / 8;

			int offset = bytesPerRow * row + left / 8;
			int bitOffset = left % 8;

			byte value = imageStream.Buffer[offset];

			int firstBits = Math.Min(bitCount, 8 - bitOffset);

			int bitMask = (1 << firstBits) - 1;
			bitMask <<= 8 - (bitOffset + firstBits);
			bitMask = ~bitMask;

			imageStream.Buffer[offset] = (byte)(value & bitMask);
			offset++;
			bitCount -= firstBits;

			// Any byte lying wholly inside the range is set to zero directly.
			while (bitCount >= 8)
			{
				imageStream.Buffer[offset] = 0;
				offset++;
				bitCount -= 8;
			}

			if (bitCount > 0)
			{
				value = imageStream.Buffer[offset];
				bitMask = ~(255 << 8 - bitCount);

				value = (byte)(value & bitMask);
				imageStream.Buffer[offset] = value;
			}
		}

		private void ClearBits8(int left, int right, int row)
		{
			PdfMemoryStream imageStream = this.imageData as PdfMemoryStream;

			// One byte per pixel, with a row stride equal to the width and no padding.
			int offset = this.width * row + left;

			for (int i = left; i <= right; i++)
			{
				imageStream.Buffer[offset++] = 0;
			}
		}

		private void ClearBits24(int left, int right, int row)
		{
			PdfMemoryStream imageStream = this.imageData as PdfMemoryStream;
			// Three bytes per pixel, with a row stride of width*3, and all three channels are
			// zeroed.
			int stride = this.width * 3;

			int offset = stride * row + 3 * left;

			for (int i = left; i <= right; i++)
			{
				imageStream.Buffer[offset++] = 0;
				imageStream.Buffer[offset++] = 0;
				imageStream.Buffer[offset++] = 0;
			}
		}

		private void ClearBits32(int left, int right, int row)
		{
			PdfMemoryStream imageStream = this.imageData as PdfMemoryStream;
			// Four bytes per pixel, with a row stride of width*4, and all four components are
			// zeroed.
			int stride = this.width * 4;

			int offset = stride * row + 4 * left;

			for (int i = left; i <= right; i++)
			{
				imageStream.Buffer[offset++] = 0;
				imageStream.Buffer[offset++] = 0;
				imageStream.Buffer[offset++] = 0;
				imageStream.Buffer[offset++] = 0;
			}
		}

		#endregion

		#region Private types and constants

		/// <summary>
		/// The image's PDF stream object, read for entries such as /Interpolate, /ImageMask and
		/// /DecodeParms, and exposed as ClearPartition.
		/// </summary>
		private PdfCosStream imageDictionary;
		private bool isImageMask;
		private PdfVisualImageFormat imageFormat;
		private int width;
		private int height;
		private double displayWidth;
		private double displayHeight;
		private double dpiX;
		private double dpiY;
		private string imageID;
		private PdfPoint[] imageCorners;
		/// <summary>
		/// Bytes that Save writes or encodes, and that the ClearBits methods change in place. Save
		/// leaves its position at 0.
		/// </summary>
		private PdfStream imageData;
		private PdfVisualImage mask;
		/// <summary>
		/// Inclusive minimum and maximum pairs per channel, in the order R, G, B, as read by
		/// SavePng.
		/// </summary>
		private int[] chromaKeyMask;
		private int bitsPerComponent;
		private PdfColorSpace colorSpace;

		#endregion
	}
}
