namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.IO;
    using BitMiracle.LibJpeg.Classic;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;

    /// <summary>
    /// JPEG (/DCTDecode) decoder of the stream filters and of the JPEG image classes, over BitMiracle.LibJpeg.NET.
    /// </summary>
    internal class JpegDecoder
    {
        private readonly Stream input;
        private jpeg_decompress_struct decoder;
        private bool isCmyk;

        internal JpegDecoder(Stream input)
        {
            this.input = input;
        }

        /// <summary>
        /// Reads the markers up to the frame header: size, components, Adobe marker and Exif orientation.
        /// </summary>
        internal void ReadHeader()
        {
            if (this.decoder != null)
            {
                return;
            }

            this.decoder = new jpeg_decompress_struct(new DecoderErrors());
            try
            {
                this.decoder.jpeg_stdio_src(this.input);
                this.decoder.jpeg_save_markers((int)JPEG_MARKER.APP1, 0xFFFF);
                this.decoder.jpeg_save_markers((int)JPEG_MARKER.APP14, 0xFFFF);
                this.decoder.jpeg_read_header(true);
            }
            catch (PdfInvalidDataException)
            {
                throw;
            }
            catch (Exception e)
            {
                throw new PdfInvalidDataException("Invalid JPEG data: " + e.Message);
            }

            this.Width = this.decoder.Image_width;
            this.Height = this.decoder.Image_height;
            this.ComponentCount = this.decoder.Num_components;
            this.Orientation = 1;
            foreach (jpeg_marker_struct marker in this.decoder.Marker_list)
            {
                byte[] data = marker.Data;
                if (marker.Marker == (int)JPEG_MARKER.APP14 && data.Length >= 5 && data[0] == 'A' && data[1] == 'd' && data[2] == 'o' && data[3] == 'b' && data[4] == 'e')
                {
                    this.HasAdobeMarker = true;
                }
                else if (marker.Marker == (int)JPEG_MARKER.APP1 && data.Length >= 14 && data[0] == 'E' && data[1] == 'x' && data[2] == 'i' && data[3] == 'f')
                {
                    this.Orientation = ExifOrientation(data, 6);
                }
            }
        }

        /// <summary>
        /// Gets whether the data holds an Adobe (APP14) marker.
        /// </summary>
        internal bool HasAdobeMarker { get; private set; }

        /// <summary>
        /// Gets the number of color components of the frame.
        /// </summary>
        internal int ComponentCount { get; private set; }

        /// <summary>
        /// Gets the Exif orientation (1 to 8, 1 when the data holds none).
        /// </summary>
        internal int Orientation { get; private set; }

        /// <summary>
        /// Gets the width of the frame in pixels.
        /// </summary>
        internal int Width { get; private set; }

        /// <summary>
        /// Gets the height of the frame in pixels.
        /// </summary>
        internal int Height { get; private set; }

        /// <summary>
        /// Tells whether the image's color space is CMYK: ARGB output converts four components from CMYK.
        /// </summary>
        internal void SetCmyk(bool isCmyk)
        {
            this.isCmyk = isCmyk;
        }

        /// <summary>
        /// Decodes the image. Without scanData the samples go to the output as they are, one byte per component
        /// (gray, RGB or CMYK); with it every pixel goes as one ARGB value, into the pixels of a PdfArgbStream or as
        /// four bytes (B, G, R, A) to another stream.
        /// </summary>
        internal void Decode(PdfStream output, bool scanData)
        {
            this.ReadHeader();
            int components = this.ComponentCount;
            if (scanData && components == 4 && !this.isCmyk)
            {
                throw new PdfInvalidDataException("JPEG data of four components in a color space that is not CMYK.");
            }

            try
            {
                this.decoder.jpeg_start_decompress();
                int width = this.decoder.Output_width;
                components = this.decoder.Output_components;
                byte[][] row = new byte[][] { new byte[width * components] };
                int[] pixels = new int[width];
                byte[] pixelBytes = new byte[width * 4];
                PdfArgbStream argb = output as PdfArgbStream;
                int y = 0;
                while (this.decoder.Output_scanline < this.decoder.Output_height)
                {
                    this.decoder.jpeg_read_scanlines(row, 1);
                    byte[] samples = row[0];
                    if (!scanData)
                    {
                        output.Write(samples, 0, samples.Length);
                        y++;
                        continue;
                    }

                    for (int x = 0; x < width; x++)
                    {
                        int r, g, b;
                        if (components == 1)
                        {
                            r = g = b = samples[x];
                        }
                        else if (components == 3)
                        {
                            r = samples[3 * x];
                            g = samples[(3 * x) + 1];
                            b = samples[(3 * x) + 2];
                        }
                        else
                        {
                            // Adobe CMYK data is stored inverted.
                            int c = samples[4 * x], m = samples[(4 * x) + 1], ye = samples[(4 * x) + 2], k = samples[(4 * x) + 3];
                            if (this.HasAdobeMarker)
                            {
                                c = 255 - c;
                                m = 255 - m;
                                ye = 255 - ye;
                                k = 255 - k;
                            }

                            r = (255 - c) * (255 - k) / 255;
                            g = (255 - m) * (255 - k) / 255;
                            b = (255 - ye) * (255 - k) / 255;
                        }

                        pixels[x] = unchecked((int)0xFF000000) | (r << 16) | (g << 8) | b;
                    }

                    if (argb != null)
                    {
                        Array.Copy(pixels, 0, argb.Buffer, y * width, Math.Min(width, argb.Buffer.Length - (y * width)));
                    }
                    else
                    {
                        Buffer.BlockCopy(pixels, 0, pixelBytes, 0, pixelBytes.Length);
                        output.Write(pixelBytes, 0, pixelBytes.Length);
                    }

                    y++;
                }

                this.decoder.jpeg_finish_decompress();
            }
            catch (PdfInvalidDataException)
            {
                throw;
            }
            catch (Exception e)
            {
                throw new PdfInvalidDataException("Invalid JPEG data: " + e.Message);
            }
        }

        /// <summary>
        /// Reads the orientation tag (0x0112) of the first image directory of Exif data that starts at start.
        /// </summary>
        private static int ExifOrientation(byte[] data, int start)
        {
            bool little = data[start] == 'I';
            Func<int, int> read16 = at => little ? data[at] | (data[at + 1] << 8) : (data[at] << 8) | data[at + 1];
            Func<int, int> read32 = at => little ? read16(at) | (read16(at + 2) << 16) : (read16(at) << 16) | read16(at + 2);
            int directory = start + read32(start + 4);
            if (directory < start || directory + 2 > data.Length)
            {
                return 1;
            }

            int count = read16(directory);
            for (int i = 0; i < count && directory + 2 + (12 * i) + 12 <= data.Length; i++)
            {
                int entry = directory + 2 + (12 * i);
                if (read16(entry) == 0x0112)
                {
                    int orientation = read16(entry + 8);
                    return orientation >= 1 && orientation <= 8 ? orientation : 1;
                }
            }

            return 1;
        }

        /// <summary>
        /// Turns LibJpeg's errors, and its warning of data that ends early, into the library's exception.
        /// </summary>
        private class DecoderErrors : jpeg_error_mgr
        {
            public override void error_exit()
            {
                throw new PdfInvalidDataException("Invalid JPEG data: " + this.format_message());
            }

            public override void emit_message(int msg_level)
            {
                if (msg_level < 0 && this.format_message() == this.GetMessageText((int)J_MESSAGE_CODE.JWRN_JPEG_EOF))
                {
                    throw new PdfInvalidDataException("JPEG data is truncated.");
                }
            }

            public override void output_message()
            {
            }
        }
    }
}
