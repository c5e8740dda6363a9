/*
 * Turns raw pixel rows read from the input stream into a PNG file: the signature, an IHDR header,
 * an optional PLTE palette, one Flate-compressed IDAT chunk and an IEND marker. Encode drives that
 * order. GetHeaderData picks the PNG color type and returns a per-pixel component count, which
 * WriteRawImageData uses to size each row. Palette and ColorSpaceType steer the color-type choice,
 * so set them before calling Encode. Each chunk is framed as a big-endian length, a four-byte
 * type, the payload and a CRC-32 over the type and payload.
 */
using System.ComponentModel;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;
using static Mivoza.Pdf.Pcl.PdfDocEncoding;

namespace Mivoza.Pdf.Imaging.Png
{
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class PngEncoder : ImageEncoder
    {
        #region Fields

        /// <summary>
        /// The standard eight-byte PNG signature that must begin the output.
        /// </summary>
        private static byte[] s_pngSignature = new byte[] { 137, (byte)'P', (byte)'N', (byte)'G', 13, 10, 26, 10 };
        /// <summary>
        /// When set, these bytes are written unchanged as the PLTE payload, and they force color
        /// type 3 (indexed).
        /// </summary>
        private byte[] _palette;
        private PdfColorSpaceType _colorSpace;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Imaging.Png.PngEncoder class with the specified width, height and input stream.
        /// </summary>
        /// <param name="width">The integer that represents the image width.</param>
        /// <param name="height">The integer that represents the image height.</param>
        /// <param name="input">The Mivoza.Pdf.Core.PdfStream to the image data.</param>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PngEncoder(int width, int height, PdfStream input) : base(width, height, input)
        {
            // GetHeaderData writes this depth into IHDR, and the row size in WriteRawImageData is
            // computed from it.
            this.bitsPerComponent = 8;
        }

        #endregion

        #region Properties

        internal byte[] Palette
        {
            set { this._palette = value; }
            get { return this._palette; }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfColorSpaceType ColorSpaceType
        {
            get
            {
                return this._colorSpace;
            }
            set
            {
                this._colorSpace = value;
            }
        }

        #endregion

        #region Methods

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override void Encode(Stream outputStream)
        {
            outputStream.Write(s_pngSignature, 0, s_pngSignature.Length);

            int compression;

            // The out value is the number of components per pixel (1, 3 or 4), not a compression
            // setting.
            var headerData = GetHeaderData(out compression);

            WriteChunk(outputStream, "IHDR", headerData);

            // The PNG standard requires PLTE to come after IHDR and before the image data.
            if (this._palette != null)
            {
                WriteChunk(outputStream, "PLTE", this._palette);
            }

            WriteRawImageData(outputStream, compression);

            WriteChunk(outputStream, "IEND", null);
        }

        private void WriteChunk(Stream stream, string type, byte[] bytes)
        {
            // A null payload gives a zero-length chunk, which is how IEND is written.
            var length = (bytes == null ? 0 : bytes.Length);

            stream.WriteByte((byte)((length >> 24) & 0xFF));
            stream.WriteByte((byte)((length >> 16) & 0xFF));
            stream.WriteByte((byte)((length >> 8) & 0xFF));
            stream.WriteByte((byte)(length & 0xFF));

            // The type name is turned into bytes through the PdfDocEncoding instance, and these
            // bytes feed both the output and the CRC.
            var chunkIdentifier = Instance.GetBytes(type);

            stream.Write(chunkIdentifier, 0, chunkIdentifier.Length);

            if (bytes != null)
            {
                stream.Write(bytes, 0, bytes.Length);
            }

            // The CRC covers the type and the payload but not the length field.
            var crcHandler = new Crc32();
            crcHandler.Update(chunkIdentifier, 0, chunkIdentifier.Length);

            if (bytes != null)
            {
                crcHandler.Update(bytes, 0, bytes.Length);
            }

            var crc = (uint)crcHandler.Value;
            stream.WriteByte((byte)((crc >> 24) & 0xFF));
            stream.WriteByte((byte)((crc >> 16) & 0xFF));
            stream.WriteByte((byte)((crc >> 8) & 0xFF));
            stream.WriteByte((byte)(crc & 0xFF));
        }

        private void WriteRawImageData(Stream stream, int bytesPerRow)
        {
            // Scratch buffer used only to read the compressed data back in 64 KiB pieces for the
            // CRC.
            var data = new byte[65536];

            var buffer = new PdfBlockStream();

            // Rounds bits up to whole bytes. For example, width 10 with 3 components at 8 bits
            // gives (240+7)/8 = 30.875, which truncates to 30. Width 10 with 1 component at 1 bit
            // gives 17/8, which truncates to 2.
            var rowSize = (int)((this.width * bytesPerRow * this.bitsPerComponent + (8 - 1)) / 8D);
            var row = new byte[rowSize];

            for (var y = 0; y < this.height; y++)
            {
                // Each scanline starts with filter type 0 (None), so the row bytes that follow are
                // stored unfiltered.
                buffer.WriteByte(0);

                this.input.Read(row, 0, row.Length);

                buffer.Write(row, 0, row.Length);
            }

            // The whole image is compressed at once, so all of it goes into a single IDAT chunk.
            buffer = StreamFilters.FlateEncode(buffer);

            // The length is only known after compression. The IDAT chunk is framed by hand here
            // because WriteChunk takes a byte array rather than a stream.
            var bufferSize = (int)buffer.Length;
            stream.WriteByte((byte)((bufferSize >> 24) & 0xFF));
            stream.WriteByte((byte)((bufferSize >> 16) & 0xFF));
            stream.WriteByte((byte)((bufferSize >> 8) & 0xFF));
            stream.WriteByte((byte)(bufferSize & 0xFF));

            var type = new byte[] { (byte)'I', (byte)'D', (byte)'A', (byte)'T' };
            stream.Write(type, 0, type.Length);

            buffer.WriteTo(stream);

            var crcHandler = new Crc32();

            crcHandler.Update(type, 0, type.Length);

            // Rewinds so that the CRC pass reads the compressed data from its start.
            buffer.Position = 0;

            var read = buffer.Read(data, 0, data.Length);

            while (read > 0)
            {
                crcHandler.Update(data, 0, read);

                read = buffer.Read(data, 0, data.Length);
            }

            var crc = (uint)crcHandler.Value;
            stream.WriteByte((byte)((crc >> 24) & 0xFF));
            stream.WriteByte((byte)((crc >> 16) & 0xFF));
            stream.WriteByte((byte)((crc >> 8) & 0xFF));
            stream.WriteByte((byte)(crc & 0xFF));
        }

        private byte[] GetHeaderData(out int bytesPerRow)
        {
            // The branches are tested in order: a palette gives indexed color, then gray. For
            // example, a 100x50 image with 20000 input bytes is not gray, matches width*height*4,
            // and so becomes RGBA with 4 components.
            bytesPerRow = 1;

            // assume greyscale with one component per pixel
            byte colorType = 0;

            // if a colour palette exists, then one palette index per pixel
            if (this._palette != null)
            {
                colorType = 3;
                bytesPerRow = 1;
            }

            // otherwise, if it's greyscale...
            else if (this._colorSpace == PdfColorSpaceType.Gray || this.input.Length == (this.width * this.height) || this.bitsPerComponent == 1)
            {
                colorType = 0;
                bytesPerRow = 1;
            }
            else if (this.input.Length == this.width * this.height * 4)
            {
                // four components (RGBA) per pixel
                colorType = 6;//RGBA
                bytesPerRow = 4;
            }
            else
            {
                // three components (RGB) colour per pixel
                colorType = 2;//RGB
                bytesPerRow = 3;
            }

            // IHDR is always 13 bytes: width and height as big-endian 32-bit values, then bit
            // depth and color type, then three method bytes.
            var headerData = new byte[13];
            headerData[0] = (byte)((this.width >> 24) & 0xFF);
            headerData[1] = (byte)((this.width >> 16) & 0xFF);
            headerData[2] = (byte)((this.width >> 8) & 0xFF);
            headerData[3] = (byte)(this.width & 0xFF);
            headerData[4] = (byte)((this.height >> 24) & 0xFF);
            headerData[5] = (byte)((this.height >> 16) & 0xFF);
            headerData[6] = (byte)((this.height >> 8) & 0xFF);
            headerData[7] = (byte)(this.height & 0xFF);
            headerData[8] = (byte)this.bitsPerComponent;
            headerData[9] = colorType;
            // Compression method 0 (deflate), filter method 0 and interlace 0 (none) are the PNG
            // defaults.
            headerData[10] = 0;
            headerData[11] = 0;
            headerData[12] = 0;

            return headerData;
        }

        #endregion
    }
}
