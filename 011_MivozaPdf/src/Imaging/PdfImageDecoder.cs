using System;
using System.ComponentModel;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Imaging
{
	/// <summary>
	/// Base class for all filters that are used to decode PDF image streams.
	/// </summary>
#if !IOS && !MONOANDROID
	[EditorBrowsable(EditorBrowsableState.Never)]
#endif
	public class PdfImageDecoder
	{
		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		public PdfImageDecoder()
		{
		}

		internal static PdfVisualImage ShowTemplate(PdfCosStream cosStream, bool forceJpegDecoding)
		{
			return Decode(cosStream, forceJpegDecoding, false, null);
		}

		/// <summary>
		/// Decodes image stream into PdfImage object.
		/// </summary>
		/// <param name="imageObject">Image stream object to decode.</param>
		/// <param name="forceJpegDecoding">Indicates whether to decode JPEG images also, default behavior is to not decode JPEG images.</param>
		/// <param name="decodeMask">Indicates whether to decode image masks also.</param>
		/// <param name="context">Context.</param>
		/// <returns>Decode PDF visual image object.</returns>
#if !IOS && !MONOANDROID
		[EditorBrowsable(EditorBrowsableState.Never)]
#endif
		public static PdfVisualImage Decode(PdfCosStream imageObject, bool forceJpegDecoding, bool decodeMask, PdfImageDecoderContext context)
		{
			int width = imageObject.GetKeyValueAsInteger(PdfNames.Width, 0);

			int height = imageObject.GetKeyValueAsInteger(PdfNames.Height, 0);

			int bitsPerComponent = imageObject.GetKeyValueAsInteger(PdfNames.BitsPerComponent, 8);

			int colorComponents = 1;

			bool isImageMask = imageObject.GetKeyValueAsBool(PdfNames.ImageMask, false);

			if (isImageMask)
			{
				bitsPerComponent = 1;
			}

			PdfColorSpace colorSpace = null;
			if (imageObject[PdfNames.ColorSpace] != null && !isImageMask)
			{
				colorSpace = PdfColorSpace.CreateFromCosColorSpace(imageObject[PdfNames.ColorSpace]);
				colorComponents = colorSpace.ColorComponentCount;
			}

			if (width < 0 || height < 0 || bitsPerComponent < 0 || colorComponents < 0 ||
				(width > 0 && (long)colorComponents * bitsPerComponent > (int.MaxValue - 7L) / width) ||
				(height > 0 && ((long)width * colorComponents * bitsPerComponent + 7) / 8 > int.MaxValue / height) ||
				(height > 0 && width > int.MaxValue / height))
			{
				throw new ArgumentOutOfRangeException("imageObject", "Image dimensions are out of range.");
			}

			double[] decode = GetDecodeMap(imageObject, colorSpace, colorComponents, bitsPerComponent);

			int[] chromaKeyMask = GetChromaKeyMask(imageObject, colorComponents);

			// encoded data format
			PdfVisualImageFormat imageFormat = PdfVisualImageFormat.Raw;

			// encoded data
			PdfBlockStream imageData = null;

			// decoded image stream (only RGB images are supported)
			PdfArgbStream decodedImageStream = null;

			if (context != null && context.DecodeForRendering && IsRenderableJpeg(imageObject))
			{
				decodedImageStream = DecodeJpegToArgb(imageObject, width, height);
			}
			else
			{
				int lineByteSize = (width * colorComponents * bitsPerComponent + 7) / 8;

				imageData = forceJpegDecoding ? imageObject.DecodedStream as PdfBlockStream : DecodeFilters(imageObject, ref imageFormat);

				if (imageData != null)
				{
					// encoded stream did not get any data -> no image was decoded
					if (imageData.Length == 0)
					{
						imageData = null;
					}
				}

				// image might not contain full color space information -> the color space
				// is derived from the size of the decoded data
				if ((imageObject.GetKeyValueAsString("/Filter", "").IndexOf("/JPX") != -1))
				{
					if (imageData != null && (colorSpace == null || colorSpace.Type == PdfColorSpaceType.Indexed))
					{
						if (imageData.Length == (width * height * 3))
						{
							colorSpace = new PdfRgbColorSpace();
						}

						if (imageData.Length == (width * height * 4))
						{
							colorSpace = new PdfCmykColorSpace();
						}

						decode = GetDecodeMap(imageObject, colorSpace, colorComponents, bitsPerComponent);
					}
				}

				if (imageFormat == PdfVisualImageFormat.Raw && imageData != null)
				{
					// Raw data that is still the stored stream, or a copy of an inline image's content
					// stream read on from the image data, holds more than the image: only its bytes are kept.
					if (imageData.Blocks == (imageObject.InternalStream as PdfBlockStream).Blocks || imageObject.KeepsPosition)
					{
						PdfBlockStream tmpBlockStream = new PdfBlockStream();

						byte[] temp = new byte[height * lineByteSize];

						imageData.Read(temp, 0, temp.Length);

						tmpBlockStream.Write(temp, 0, temp.Length);

						imageData = tmpBlockStream;

						imageData.Position = 0;
					}

					// make sure all scan lines are decoded, PDF specification allows such images,
					// raw image data should always consists of height * lineByteSize data
					if (imageData.Length < (height * lineByteSize))
					{
						imageData.SetLength(height * lineByteSize);
					}

					if (isImageMask)
					{
						for (int i = 0; i < imageData.Blocks.Count; i++)
						{
							for (int j = 0; j < imageData.Blocks[i].Length; j++)
							{
								imageData.Blocks[i][j] = (byte)~imageData.Blocks[i][j];
							}
						}
					}

					if (colorSpace != null && colorSpace.Type == PdfColorSpaceType.Indexed)
					{
						ApplyIndexedDecode(imageData, decode, (1 << bitsPerComponent) - 1);
					}
					else
					{
						ApplyDecode(imageData, decode, colorComponents);
					}
				}
			}

			PdfVisualImage image = new PdfVisualImage();

			image.ClearPartition = imageObject;
			image.ImageFormat = imageFormat;
			if (imageData != null)
			{
				bool useBuffer = context != null && context.UseBuffer;
				byte[] buffer = useBuffer ? context.Buffer : imageData.ToArray();

				if (buffer.Length < imageData.Length)
				{
					buffer = imageData.ToArray();
					context.Buffer = buffer;
				}
				else
				{
					if (useBuffer)
					{
						imageData.CopyToArray(buffer);
					}
				}

				image.ImageStream = new PdfMemoryStream(buffer);
			}
			image.BitsPerComponent = bitsPerComponent;
			image.ColorSpace = colorSpace;
			image.Width = width;
			image.Height = height;
			image.IsImageMask = isImageMask;
			image.ChromaKeyMask = chromaKeyMask;

			// if image is decoded as RGB image data then use it
			if (decodedImageStream != null)
			{
				image.ImageStream = decodedImageStream;
				image.ColorSpace = new PdfRgbColorSpace();
			}

			if (decodeMask)
			{
				PdfCosStream maskObject = imageObject[PdfNames.Mask] as PdfCosStream;
				if (maskObject == null)
				{
					maskObject = imageObject[PdfNames.SMask] as PdfCosStream;
				}

				if (maskObject != null)
				{
					image.Mask = Decode(maskObject, true, false, null);
				}
			}

			return image;
		}

		private static PdfBlockStream DecodeFilters(PdfCosStream imageObject, ref PdfVisualImageFormat imageFormat)
		{
			PdfCosArray filters = imageObject[PdfNames.Filter] as PdfCosArray;

			if (filters == null)
			{
				filters = new PdfCosArray();

				PdfCosName tmpFilter = imageObject[PdfNames.Filter] as PdfCosName;

				if (tmpFilter != null)
				{
					filters.Add(tmpFilter);
				}
			}

			PdfCosArray parameters = imageObject[PdfNames.DecodeParms] as PdfCosArray;

			if (parameters == null)
			{
				PdfCosDictionary tmpParameters = imageObject[PdfNames.DecodeParms] as PdfCosDictionary;

				if (tmpParameters != null)
				{
					parameters = new PdfCosArray();
					parameters.Add(tmpParameters);
				}
			}

			if (parameters == null)
			{
				parameters = new PdfCosArray();

				for (int i = 0; i < filters.Length; i++)
				{
					parameters.Add(PdfCosNull.Null);
				}
			}

			PdfStream imageStream = imageObject.InternalStream;

			imageStream.Position = 0;

			PdfBlockStream tempStream = imageStream as PdfBlockStream;
			PdfBlockStream tempStream2 = new PdfBlockStream();
			PdfBlockStream tempStreamSwap = null;

			// don't swap streams after an unknown filter
			bool allowStreamSwap = true;

			for (int i = 0; i < filters.Length; i++)
			{
				if (i > 0)
				{
					if (allowStreamSwap)
					{
						if (tempStream == imageStream)
						{
							tempStream = new PdfBlockStream();
						}

						tempStreamSwap = tempStream;
						tempStream = tempStream2;
						tempStream2 = tempStreamSwap;
						tempStream2.SetLength(0, false);
					}
				}

				allowStreamSwap = true;

				switch (filters[i].ToString())
				{
					case "/ASCIIHexDecode":
					case "/AHx":
						{
							StreamFilters.AsciiHexDecode(tempStream, tempStream2);
						}
						break;

					case "/ASCII85Decode":
					case "/A85":
						{
							StreamFilters.Ascii85Decode(tempStream, tempStream2);
						}
						break;

					case "/RunLengthDecode":
					case "/RL":
						{
							StreamFilters.RunLengthDecode(tempStream, tempStream2);
						}
						break;

					case "/FlateDecode":
					case "/Fl":
						{
							StreamFilters.FlateDecode((Stream)tempStream, tempStream2);

							PdfCosDictionary cosParameters = parameters[i] as PdfCosDictionary;

							if (cosParameters != null)
							{
								if (tempStream == imageStream)
								{
									tempStream = new PdfBlockStream();
								}

								tempStreamSwap = tempStream;
								tempStream = tempStream2;
								tempStream2 = tempStreamSwap;
								tempStream2.SetLength(0, false);

								StreamFilters.UndoPredictor(tempStream, cosParameters, tempStream2);
							}
						}
						break;

					case "/CCITTFaxDecode":
					case "/CCF":
						{
							CcittFaxDecoder ccittFaxFilter = new CcittFaxDecoder((parameters[i] as PdfCosDictionary));
							ccittFaxFilter.Decode(tempStream, tempStream2);
						}
						break;

					case "/JBIG2Decode":
					case "/JBIG2":
						{
							Jbig2Decoder jbig2DecodeFilter = new Jbig2Decoder((parameters[i] as PdfCosDictionary));
							jbig2DecodeFilter.Decode(tempStream, tempStream2);
						}
						break;

					case "/DCTDecode":
					case "/DCT":
						{
							tempStream2 = tempStream;
							imageFormat = PdfVisualImageFormat.Jpeg;
						}
						break;

					case "/JPXDecode":
					case "/JPX":
						{
							tempStream2 = tempStream;
							imageFormat = PdfVisualImageFormat.Jpeg2000;
						}
						break;

					case "/LZWDecode":
					case "/LZW":
						{
							LzwDecoder lzwDecodeFilter = new LzwDecoder((parameters[i] as PdfCosDictionary));
							lzwDecodeFilter.InternalReset();
							lzwDecodeFilter.Decode((Stream)tempStream, (Stream)tempStream2);
						}
						break;

					default:
						allowStreamSwap = false;
						break;
				}
			}

			if (tempStream != imageStream || filters.Length == 1)
			{
				imageStream = tempStream2;
			}

			imageStream.Position = 0;

			return imageStream as PdfBlockStream;
		}

		private static double[] GetDecodeMap(PdfCosStream imageObject, PdfColorSpace colorSpace, int colorComponents, int bitsPerComponent)
		{
			double[] decodeMap = new double[64];

			PdfCosArray decodeArray = imageObject[PdfNames.Decode] as PdfCosArray;

			if (decodeArray != null)
			{
				double[] temp = decodeArray.ReadArrayData();

				int length = Math.Min(colorComponents * 2, temp.Length);

				for (int i = 0; i < length; i++)
				{
					decodeMap[i] = temp[i];
				}
			}
			else
			{
				double maxValue = colorSpace != null && colorSpace.Type == PdfColorSpaceType.Indexed ? (1 << bitsPerComponent) - 1 : 1;

				for (int i = 0; i < colorComponents * 2; i++)
				{
					decodeMap[i] = (i & 1) == 1 ? maxValue : 0.0;
				}
			}

			return decodeMap;
		}

		private static int[] GetChromaKeyMask(PdfCosStream imageObject, int colorComponents)
		{
			int[] chromaKeyMask = null;

			PdfCosArray tmpMask = imageObject[PdfNames.Mask] as PdfCosArray;

			if (tmpMask != null)
			{
				int[] temp = tmpMask.ToIntArray();

				int length = Math.Min(temp.Length, colorComponents * 2);

				chromaKeyMask = new int[colorComponents * 2];

				for (int i = 0; i < length; i++)
				{
					chromaKeyMask[i] = (int)temp[i];
				}
			}

			return chromaKeyMask;
		}

		private static void ApplyIndexedDecode(PdfBlockStream imageData, double[] decodeMap, int map)
		{
			int offset = 0;
			int multiplier = 0;

			int low = (int)decodeMap[0] * 256;
			int high = (int)decodeMap[1] * 256;
			offset = low;
			multiplier = (high - low) / map;

			if (low != 0 || high != map * 256)
			{
				for (int i = 0; i < imageData.Blocks.Count; i++)
				{
					for (int j = 0; j < imageData.Blocks[i].Length; j++)
					{
						imageData.Blocks[i][j] = (byte)((offset + (((imageData.Blocks[i][j] << 8) * multiplier) >> 8)) >> 8);
					}
				}
			}
		}

		private static void ApplyDecode(PdfBlockStream imageData, double[] decodeMap, int colorComponents)
		{
			int[] offsetMap = new int[32];
			int[] multiplierMap = new int[32];

			bool needDecode = false;
			for (int i = 0; i < colorComponents; i++)
			{
				int offsetBase = (int)(decodeMap[i * 2] * 255);
				int offsetHigh = (int)(decodeMap[i * 2 + 1] * 255);

				offsetMap[i] = offsetBase;
				multiplierMap[i] = offsetHigh - offsetBase;

				needDecode = needDecode || (offsetBase != 0 || offsetHigh != 255);
			}

			if (needDecode)
			{
				int value = 0;

				long position = imageData.Position;

				while (true)
				{
					if (imageData.Peek() == -1)
					{
						break;
					}

					for (int i = 0; i < colorComponents; i++)
					{
						value = imageData.Peek();
						value = offsetMap[i] + BlendMath.ShowTemplate(value, multiplierMap[i]);
						imageData.WriteByte((byte)value);
					}
				}

				imageData.Position = position;
			}
		}

		private static PdfArgbStream DecodeJpegToArgb(PdfCosStream imageObject, int width, int height)
		{
			PdfArgbStream decodedImageStream = new PdfArgbStream(width * height);

			imageObject.InternalStream.Position = 0;
			DctDecodeFilter decodeFilter = new DctDecodeFilter(imageObject);
			decodeFilter.InlineImage = false;
			decodeFilter.Decode(imageObject.InternalStream, decodedImageStream, true);

			return decodedImageStream;
		}

		private static bool IsRenderableJpeg(PdfCosStream imageObject)
		{
			int bitsPerComponent = imageObject.GetKeyValueAsInteger(PdfNames.BitsPerComponent, 0);

			string colorSpace = imageObject.GetKeyValueAsString(PdfNames.ColorSpace, "");

			PdfCosArray filters = imageObject[PdfNames.Filter] as PdfCosArray;

			bool jpegImage = false;

			if (filters == null)
			{
				PdfCosName tmpFilter = imageObject[PdfNames.Filter] as PdfCosName;

				if (tmpFilter != null)
				{
					filters = new PdfCosArray();
					filters.Add(tmpFilter);
				}
			}

			if (filters != null && filters.Length == 1)
			{
				PdfCosName filter = filters[0] as PdfCosName;

				jpegImage = filter.Value == "/DCTDecode";
			}

			if (bitsPerComponent == 8)
			{
				if (colorSpace == "/DeviceRGB" || colorSpace == "/DeviceCMYK")
				{
					return jpegImage;
				}
			}

			return false;
		}
	}
}
