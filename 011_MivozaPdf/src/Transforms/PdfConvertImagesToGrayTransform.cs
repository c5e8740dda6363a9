/*
 * Converts the images drawn by a page's content stream to gray by replacing each non-gray image
 * XObject in the page resources with a new Flate-encoded stream. TransformOperator is called once
 * per content stream operator. It passes every operator through unchanged, and for image display
 * operators it finds the image through the /Resources and /XObject dictionaries of
 * Context.ContentStreamContainer. ConvertImage picks a converter by the decoded color space type;
 * the RGB, indexed and other converters weight red, green and blue by 0.21, 0.72 and 0.07. The new
 * stream is stored under the same name, so the content stream itself needs no edits.
 */
using System;
using System.Collections.Generic;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Transforms
{
    /// <summary>
    /// Represents PDF page transform that convert color and grayscale images to gray color space.
    /// </summary>
    public class PdfConvertImagesToGrayTransform : PdfPageTransform
    {
        /// <summary>
        /// Initializes a new instance of the PdfConvertImagesToGrayTransform class.
        /// </summary>
        public PdfConvertImagesToGrayTransform()
        {
        }

        // Transform Operator.
        protected override void TransformOperator(PdfContentStreamOperator input, List<PdfContentStreamOperator> output)
        {
            // Only image display operators lead to a lookup; the cast gives null for every other
            // operator, which is then just passed through.
            PdfDisplayImageXObjectOperator op = input as PdfDisplayImageXObjectOperator;

            if (op != null)
            {
                // Only the container's own /Resources entry is searched; if it, /XObject or the
                // named stream is missing, the image is left as it is.
                PdfCosDictionary resources = Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

                if (resources != null)
                {
                    PdfCosDictionary xObjects = resources[PdfNames.XObject] as PdfCosDictionary;

                    if (xObjects != null)
                    {
                        PdfCosStream imageStream = xObjects[op.ImageID] as PdfCosStream;

                        if (imageStream != null)
                        {
                            String colorSpace = imageStream.GetKeyValueAsString("/ColorSpace", "");

                            // Images that already use /DeviceGray, and streams with no /ColorSpace
                            // entry, are left unchanged.
                            if (colorSpace != "" && colorSpace != "/DeviceGray")
                            {
                                PdfVisualImage image = PdfImageDecoder.ShowTemplate(imageStream, true);

                                PdfCosStream newImageStream = ConvertImage(image);

                                // The entry is replaced under the same name. A later draw of that
                                // name finds the new stream, and where that stream's color space
                                // is /DeviceGray it is skipped.
                                xObjects[op.ImageID] = newImageStream;
                            }
                        }
                    }
                }
            }

            // The operator is always kept, so the image keeps being drawn; only the object it
            // names changes.
            output.Add(input);
        }

        private PdfCosStream ConvertImage(PdfVisualImage image)
        {
            PdfCosStream newImageStream = null;

            // Calibrated RGB is handled like device RGB, so its calibration data is not applied.
            if (image.ColorSpace.Type == PdfColorSpaceType.Rgb || image.ColorSpace.Type == PdfColorSpaceType.CalRgb)
            {
                newImageStream = ConvertRgbImage(image);
            }
            else if (image.ColorSpace.Type == PdfColorSpaceType.CalGray)
            {
                // CalGray samples are already single-component, so the data is Flate-encoded again
                // as it is and only the color space is relabeled.
                newImageStream = new PdfCosStream(image.ClearPartition.Items);

                newImageStream[PdfNames.Filter] = PdfNames.FlateDecode;

                newImageStream[PdfNames.ColorSpace] = PdfNames.DeviceGray;

                newImageStream.InternalStream = StreamFilters.FlateEncode(image.ImageStream);
            }
            else if (image.ColorSpace.Type == PdfColorSpaceType.Indexed)
            {
                newImageStream = ConvertIndexedImage(image);
            }
            else
            {
                newImageStream = ConvertOtherImage(image);
            }

            return newImageStream;
        }

        private PdfCosStream ConvertRgbImage(PdfVisualImage image)
        {
            PdfBlockStream blockStream = new PdfBlockStream();

            if (image.BitsPerComponent == 8)
            {
                byte[] components = new byte[3];

                // Pixels are read three bytes at a time until a read comes back short, so a
                // trailing partial pixel is dropped. For example, pure green (0,255,0) gives
                // 0.72*255+0.5 = 184.1, stored as 184.
                while (image.ImageStream.Read(components, 0, 3) == 3)
                {
                    byte blackwhite = (byte)(0.21 * components[0] + 0.72 * components[1] + 0.07 * components[2] + 0.5);

                    blockStream.WriteByte(blackwhite);
                }
            }
            else if (image.BitsPerComponent == 4)
            {
                bool first_nibble = true;

                byte b = 0;

                byte next = 0;

                byte red = 0;

                byte green = 0;

                byte blue = 0;

                // At 4 bits, two pixels use three bytes: an odd-numbered column reads two bytes,
                // and the next column reuses the second of them and reads one more.
                for (int row = 0; row < image.Height; row++)
                {
                    // Resetting at the start of each row begins every row on a fresh byte; with an
                    // odd width, the rest of the last byte read is not used.
                    first_nibble = true;

                    for (int col = 0; col < image.Width; col++)
                    {
                        if (first_nibble)
                        {
                            b = (byte)image.ImageStream.ReadByte();

                            next = (byte)image.ImageStream.ReadByte();

                            red = (byte)(b | 0x0F);

                            green = (byte)((b << 4) | 0x0F);

                            blue = (byte)(next | 0x0F);
                        }
                        else
                        {
                            b = (byte)image.ImageStream.ReadByte();

                            red = (byte)((next << 4) | 0x0F);

                            green = (byte)(b | 0x0F);

                            blue = (byte)((b << 4) | 0x0F);
                        }

                        // The weights add up to 1, so the rounded result stays within 0..255 and
                        // fits in a byte.
                        byte blackwhite = (byte)(0.21 * red + 0.72 * green + 0.07 * blue + 0.5);
                        
                        blockStream.WriteByte(blackwhite);

                        first_nibble = !first_nibble;
                    }
                }
            }
            else
            {
                // Other depths are read bit by bit. Each row starts on a byte boundary, and each
                // sample is scaled from 0..maxValue to 0..255.
                int bpc = image.BitsPerComponent;

                // For example, bpc = 2 gives maxValue 3, so equal samples of 1 map to 1*255/3+0.5
                // = 85.5, stored as 85.
                int maxValue = (1 << bpc) - 1;

                int[] samples = new int[3];

                for (int row = 0; row < image.Height; row++)
                {
                    // A reader of its own for each row drops the unused bits at the row's end.
                    BitStreamReader reader = new BitStreamReader(image.ImageStream);

                    for (int col = 0; col < image.Width; col++)
                    {
                        for (int c = 0; c < 3; c++)
                        {
                            // Past the end of the data the reader gives all ones, read as maxValue.
                            samples[c] = reader.ReadBits(bpc) & maxValue;
                        }

                        byte blackwhite = (byte)((0.21 * samples[0] + 0.72 * samples[1] + 0.07 * samples[2]) * 255.0 / maxValue + 0.5);

                        blockStream.WriteByte(blackwhite);
                    }
                }
            }

            // The buffer is rewound so that FlateEncode reads the gray bytes from the start.
            blockStream.Position = 0;

            PdfCosStream newImageStream = new PdfCosStream(image.ClearPartition.Items);

            newImageStream[PdfNames.Filter] = PdfNames.FlateDecode;

            newImageStream[PdfNames.ColorSpace] = PdfNames.DeviceGray;

            // Every branch above writes one byte per pixel, so the new image always declares 8
            // bits per component.
            newImageStream[PdfNames.BitsPerComponent] = new PdfCosNumber(8);

            newImageStream.InternalStream = StreamFilters.FlateEncode(blockStream);

            return newImageStream;
        }

        private PdfCosStream ConvertIndexedImage(PdfVisualImage image)
        {
            (image.ColorSpace as PdfIndexedColorSpace).Init();

            // Init is called before RgbColorTable is read; the table holds three bytes (red,
            // green, blue) per palette entry.
            byte[] indexedPalette = (image.ColorSpace as PdfIndexedColorSpace).RgbColorTable;

            // Integer division drops any trailing partial entry; the gray palette holds one byte
            // per entry.
            byte[] modifyedPalette = new byte[indexedPalette.Length / 3];

            for (int i = 0; i < modifyedPalette.Length; ++i)
            {
                // For example, yellow (255,255,0) becomes 0.21*255+0.72*255+0.5 = 237.65, stored
                // as 237.
                modifyedPalette[i] = (byte)(0.21 * indexedPalette[3 * i + 0] + 0.72 * indexedPalette[3 * i + 1] + 0.07 * indexedPalette[3 * i + 2] + 0.5);
            }

            // The color space stays indexed with a gray base, so the index data is not changed and
            // only the palette is converted.
            PdfIndexedColorSpace colorSpace = new PdfIndexedColorSpace();
            colorSpace.BaseColorSpace = new PdfGrayColorSpace();
            colorSpace.ColorCount = modifyedPalette.Length;
            colorSpace.ColorTable = modifyedPalette;

            PdfCosStream newImageStream = new PdfCosStream(image.ClearPartition.Items);

            newImageStream[PdfNames.Filter] = PdfNames.FlateDecode;

            newImageStream[PdfNames.ColorSpace] = colorSpace.CosColorSpace;

            newImageStream.InternalStream = StreamFilters.FlateEncode(image.ImageStream);

            return newImageStream;
        }

        private PdfCosStream ConvertOtherImage(PdfVisualImage image)
        {
            PdfBlockStream blockStream = new PdfBlockStream();

            int ccnt = image.ColorSpace.ColorComponentCount;

            // Samples are converted at 8 bits; other depths are widened to 8 bits first.
            WidenSamplesTo8Bits(image);
            if (image.BitsPerComponent == 8)
            {
                double[] cvals = new double[ccnt];
                
                // The same buffer is used for the input samples and for the RGB result, so the
                // samples are first copied into cvals as 0..1 values before ConvertToRgb
                // overwrites it.
                while (image.ImageStream.Read(workBuffer, 0, ccnt) == ccnt)
                {
                    for (int i = 0; i < ccnt; i++)
                    {
                        cvals[i] = workBuffer[i] / 255.0;
                    }

                    image.ColorSpace.ConvertToRgb(cvals, 0, workBuffer, 0);
                    
                    // The gray value uses the first three bytes that ConvertToRgb writes into the
                    // buffer, weighted the same way as in the RGB path.
                    byte blackwhite = (byte)(0.21 * workBuffer[0] + 0.72 * workBuffer[1] + 0.07 * workBuffer[2] + 0.5);

                    blockStream.WriteByte(blackwhite);
                }
            }

            blockStream.Position = 0;

            // The dictionary is built the same way as in ConvertRgbImage, with Flate, /DeviceGray
            // and 8 bits per component to match the one byte written per pixel.
            PdfCosStream newImageStream = new PdfCosStream(image.ClearPartition.Items);

            newImageStream[PdfNames.Filter] = PdfNames.FlateDecode;

            newImageStream[PdfNames.ColorSpace] = PdfNames.DeviceGray;

            newImageStream[PdfNames.BitsPerComponent] = new PdfCosNumber(8);

            newImageStream.InternalStream = StreamFilters.FlateEncode(blockStream);

            return newImageStream;
        }
    }
}
