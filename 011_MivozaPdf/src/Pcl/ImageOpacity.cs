using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
	/// <summary>
	/// Builds or updates the soft mask of an image so it draws with a uniform opacity.
	/// </summary>
	internal class ImageOpacity
	{
        internal static void ShowTemplate(PdfCosStream image, double alpha)
        {
            // Width and height fall back to 0, which yields an empty mask rather than an error.
            int width = image.GetKeyValueAsInteger("/Width", 0);
            int height = image.GetKeyValueAsInteger("/Height", 0);
            var softMask = (image[PdfNames.SMask] as PdfCosStream);
            PdfBlockStream maskData;
            int i;
            // Without an existing mask, a new 8-bit DeviceGray mask is built with one byte per
            // pixel.
            if (softMask == null)
            {
                maskData = new PdfBlockStream();
                for (i = 0; i < width * height; i++)
                {
                    // Alpha is expected in 0..1; adding 0.5 rounds, so 0.5 gives 128.
                    maskData.WriteByte((byte)(255.0 * alpha + 0.5));
                }
                softMask = new PdfCosStream();
                softMask[PdfNames.Width] = new PdfCosNumber((double)width);
                softMask[PdfNames.Height] = new PdfCosNumber((double)height);
                softMask[PdfNames.BitsPerComponent] = new PdfCosNumber(8.0);
                softMask[PdfNames.Filter] = PdfNames.FlateDecode;
                softMask[PdfNames.Subtype] = PdfNames.Image;
                softMask[PdfNames.ColorSpace] = PdfNames.DeviceGray;
                softMask.InternalStream = StreamFilters.FlateEncode(maskData);
                // Length must match the compressed stream, so it is set after CleanWindow has run.
                softMask[PdfNames.Length] = new PdfCosNumber((double)softMask.Stream.Length);
                image[PdfNames.SMask] = softMask;
                return;
            }
            // An existing mask is updated in place; zero bytes stay zero so fully transparent
            // pixels keep their shape.
            PdfStream decodedStream = softMask.DecodedStream;
            byte value = (byte)(255.0 * alpha + 0.5);
            for (i = 0; i < decodedStream.Length; i++)
            {
                if (decodedStream.Peek() != 0)
                {
                    decodedStream.WriteByte(value);
                }
                else
                {
                    decodedStream.ReadByte();
                }
            }
            // The updated bytes are compressed again and Length is refreshed to match.
            softMask.InternalStream = StreamFilters.FlateEncode(decodedStream);
            softMask[PdfNames.Length] = new PdfCosNumber((double)softMask.Stream.Length);
        }
	}
}
