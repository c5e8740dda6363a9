/*
 * Decodes JPEG 2000 data into rows of interleaved 8-bit samples. Decode buffers the whole input,
 * chooses codestream or JP2 format from the first two bytes, runs the OpenJpeg decoder, then
 * applies a palette and converts sYCC or eYCC to RGB. Decoder failures are raised as
 * PdfInvalidDataException, carrying the first recorded event message when there is one. Each
 * output row then takes samples from every opaque component, scaled to 0..255.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;
    using OpenJpeg;

    /// <summary>
    /// JPEG 2000 (/JPXDecode) decoder of the stream filters, over the OpenJpeg decoder of PdfPig.Filters.Jpx.OpenJpeg:
    /// a JP2 file or a bare codestream gives its color components (a palette applied, alpha left out) as interleaved
    /// samples of 8 bits.
    /// </summary>
    internal class Jpeg2000Decoder
    {
        internal void Decode(Stream input, PdfBlockStream output)
        {
            MemoryStream data = new MemoryStream();
            input.CopyTo(data);
            byte[] bytes = data.ToArray();
            string error = null;
            JPXImage image = null;
            try
            {
                // A codestream starts with its SOC marker, a JP2 file with its signature box.
                CompressionInfo decoder = new CompressionInfo(true, bytes.Length > 1 && bytes[0] == 0xFF && bytes[1] == 0x4F ? CodecFormat.Jpeg2K : CodecFormat.Jpeg2P);
                // Keeps only the first reported message, so later messages do not overwrite the
                // original cause.
                decoder.EventManager = new EventMgr((message, client) => error = error ?? message, null, null);
                CIO stream = decoder.OpenCIO(new MemoryStream(bytes), true);
                if (!decoder.SetupDecoder(stream, new DecompressionParameters()) || !decoder.ReadHeader(out image) ||
                    !decoder.Decode(image) || !decoder.EndDecompress())
                {
                    throw new PdfInvalidDataException("Invalid JPEG 2000 data: " + (error ?? "the image could not be decoded."));
                }

                if (image.IsIndexed)
                {
                    image.ApplyIndex();
                }

                if (image.ColorSpace == COLOR_SPACE.sYCC)
                {
                    image.SyccToRGB(decoder);
                }
                else if (image.ColorSpace == COLOR_SPACE.eYCC)
                {
                    image.ESyccToRGB(decoder);
                }
            }
            catch (PdfInvalidDataException)
            {
                // Rethrown as is, so the message already built above is not wrapped a second time.
                throw;
            }
            catch (Exception e)
            {
                throw new PdfInvalidDataException("Invalid JPEG 2000 data: " + (error ?? e.Message));
            }

            var components = image.GetOpagueComponents();
            int width = image.Width;
            int height = image.Height;
            byte[] row = new byte[width * components.Length];
            for (int y = 0; y < height; y++)
            {
                for (int c = 0; c < components.Length; c++)
                {
                    var component = components[c];
                    // Signed samples are shifted up by half their range; for 8-bit signed data the
                    // shift is 128, moving -128..127 to 0..255.
                    int shift = component.Signed ? 1 << (component.Prec - 1) : 0;
                    int maximum = (1 << component.Prec) - 1;
                    // Rows of subsampled components repeat as well; with DY of 2, image rows 4 and
                    // 5 both read component row 2, clamped to the component's last row.
                    int componentY = Math.Min(y / (int)component.DY, component.Height - 1);
                    for (int x = 0; x < width; x++)
                    {
                        // Subsampled components are widened by repeating their samples.
                        int componentX = Math.Min(x / (int)component.DX, component.Width - 1);
                        int sample = component.Data[(componentY * component.Width) + componentX] + shift;
                        sample = Math.Max(0, Math.Min(maximum, sample));
                        // Other precisions are rescaled; a 12-bit sample of 4095 gives
                        // 4095*255/4095 = 255, and 2048 gives 127.
                        row[(x * components.Length) + c] = (byte)(component.Prec == 8 ? sample : sample * 255 / maximum);
                    }
                }

                // One row is written per image row, so the output holds width × height × component
                // count bytes.
                output.Write(row, 0, row.Length);
            }
        }
    }
}
