/*
 * Decodes a PNG stream into a PDF image XObject. Read walks the chunks and keeps the IHDR
 * geometry, the PLTE palette, the tRNS table and the combined IDAT data. It then inflates that
 * data and undoes the PNG row filters or the interlacing into the shared buffer. CreateImage must
 * run after Read: it turns that buffer into a Flate-encoded image stream whose color space follows
 * the IHDR color type. It adds a DeviceGray soft mask when a transparency table or an alpha
 * channel supplies one, using SplitAlpha to separate the color samples from the alpha bytes for
 * gray-alpha and RGBA images.
 */
using System;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Imaging.Png;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Keeps the state that Read fills and CreateImage consumes; none of it is meaningful until
    /// Read has returned.
    /// </summary>
    internal class PngDecoder
    {
        #region Fields

        private int imgWidth;
        private int imgHeight;
        /// <summary>
        /// IHDR color type: 0 gray, 2 RGB, 3 palette, 4 gray with alpha, 6 RGBA; any other value
        /// leaves ColorSpace unset in CreateImage.
        /// </summary>
        private int colorSpaceType;
        /// <summary>
        /// Holds the IHDR bit-depth byte (bits per sample); it becomes BitsPerComponent and enters
        /// every row-size calculation.
        /// </summary>
        private int channelCount;
        /// <summary>
        /// Raw PLTE bytes, three per entry; only the palette color type reads them.
        /// </summary>
        private PdfBlockStream imageData;
        /// <summary>
        /// Raw tRNS bytes, read as one alpha byte per palette index.
        /// </summary>
        private PdfBlockStream alphaData;
        /// <summary>
        /// Collects the IDAT data during Read, then holds the unfiltered pixel rows that
        /// CreateImage encodes.
        /// </summary>
        private PdfBlockStream buffer;

        #endregion

        #region Constructors

        internal PngDecoder()
        {
            buffer = new PdfBlockStream();
        }

        #endregion

        #region Methods

        internal void Read(System.IO.Stream stream)
        {
            // One 1 KB scratch array serves the signature check and every chunk copy loop.
            var chunk = new byte[1024];

            stream.Read(chunk, 0, 8);

            // The eight fixed PNG signature bytes; anything else is rejected before any chunk is
            // parsed.
            if (chunk[0] != 137 || chunk[1] != 'P' || chunk[2] != 'N' || chunk[3] != 'G' || chunk[4] != 0x0D || chunk[5] != 0x0A || chunk[6] != 0x1A || chunk[7] != 0x0A)
            {
                throw new PngDecodeException("Invalid PNG image, unknown PNG signature.");
            }

            // Parameters for UndoPredictor: Predictor 15 selects the per-row PNG filters, Colors
            // starts at 3 until IHDR overwrites it, and IHDR supplies Columns and
            // BitsPerComponent.
            var decodeParams = new PdfCosDictionary();

            decodeParams[PdfNames.Predictor] = new PdfCosNumber(15);
            var colorsCosNumber = new PdfCosNumber(3);
            decodeParams[PdfNames.Colors] = colorsCosNumber;

            var reader = new BigEndianReader(stream);

            var chunkLenght = chunk.Length;
            var read = 0;
            // Receives the IHDR interlace byte: 0 selects the plain row unfilter, any other value
            // the interlaced decoder.
            var useFlates = 0;
            // Loop flag that only the IEND chunk clears.
            var hasNonTransparentPixel = true;

            while (hasNonTransparentPixel)
            {
                var length = reader.ReadInt32();
                var type = reader.ReadInt32();

                if (type == 0)
                {
                    throw new PngDecodeException("Invalid PNG image, missing IEND chunk.");
                }

                if (length < 0)
                {
                    throw new PngDecodeException("Invalid PNG image, invalid chunk length.");
                }

                // IEND (the PngChunkType value) ends the loop without its CRC being skipped.
                if (type == 1229278788)
                {
                    hasNonTransparentPixel = false;
                    continue;
                }

                // Only IHDR, PLTE, tRNS and IDAT are parsed. Other chunks are passed over by
                // seeking past their data and 4-byte CRC, so the stream must support Seek.
                switch (type)
                {
                    case 1229472850:
                    case 1347179589:
                    case 1951551059:
                    case 1229209940:
                        break;

                    default:
                        //ignore not supported chunk
                        stream.Seek(length + 4, SeekOrigin.Current);
                        continue;
                }

                switch (type)
                {
                    //IHDR
                    case 1229472850:
                        this.imgWidth = reader.ReadInt32();
                        decodeParams[PdfNames.Columns] = new PdfCosNumber(this.imgWidth);
                        this.imgHeight = reader.ReadInt32();

                        this.channelCount = reader.ReadByte();
                        decodeParams[PdfNames.BitsPerComponent] = new PdfCosNumber(this.channelCount);
                        this.colorSpaceType = reader.ReadByte();
                        // Samples per pixel: gray and palette indices have one, RGB three, gray
                        // with alpha two, RGBA four. For example, color type 6 sets Colors to 4.
                        switch (this.colorSpaceType)
                        {
                            case 0:
                            case 3:
                                colorsCosNumber.Value = 1;
                                break;

                            case 2:
                                colorsCosNumber.Value = 3;
                                break;

                            case 4:
                                colorsCosNumber.Value = 2;
                                break;

                            case 6:
                                colorsCosNumber.Value = 4;
                                break;
                        }

                        // The compression and filter method bytes are read only to reach the
                        // interlace byte that follows them.
                        var compression = reader.ReadByte();
                        var filter = reader.ReadByte();
                        useFlates = reader.ReadByte();
                        break;
                    //tRNS
                    //transparency of the palette entries
                    case 1951551059:
                        this.alphaData = new PdfBlockStream();
                        while (length > 0)
                        {
                            read = stream.Read(chunk, 0, Math.Min(length, chunk.Length));
                            if (read <= 0)
                            {
                                break;
                            }
                            this.alphaData.Write(chunk, 0, read);
                            length -= read;
                        }
                        break;
                    //IDAT
                    //color channels (can be multiple parts in PNG image)
                    case 1229209940:
                        // Each IDAT chunk is gathered and then appended to buffer, so all IDAT
                        // chunks together form one zlib stream.
                        var tempData = new PdfBlockStream();
                        while (length > 0)
                        {
                            chunkLenght = Math.Min(length, chunk.Length);
                            read = stream.Read(chunk, 0, chunkLenght);
                            // A short read counts as truncated data and throws, whereas the PLTE
                            // and tRNS loops stop quietly at end of stream.
                            if (read != chunkLenght)
                            {
                                throw new PngDecodeException("Invalid PNG image, missing chunk data.");
                            }
                            tempData.Write(chunk, 0, chunkLenght);
                            length -= chunkLenght;
                        }

                        tempData.WriteTo(this.buffer);
                        break;

                    //PLTE
                    //palette
                    case 1347179589:
                        this.imageData = new PdfBlockStream();
                        while (length > 0)
                        {
                            read = stream.Read(chunk, 0, Math.Min(length, chunk.Length));
                            if (read <= 0)
                            {
                                break;
                            }
                            this.imageData.Write(chunk, 0, read);
                            length -= read;
                        }
                        break;
                }

                //skip CRC
                stream.Seek(4, SeekOrigin.Current);
            }

            // Rewind so inflating starts at the first IDAT byte; the buffer is then emptied to
            // receive the decoded rows.
            this.buffer.Position = 0;
            var source = StreamFilters.FlateDecode(this.buffer);
            this.buffer.SetLength(0, false);

            if (useFlates == 0)
            {
                StreamFilters.UndoPredictor(source, decodeParams, this.buffer);
            }
            else
            {
                // Bytes per pixel rounded up, e.g. 8-bit RGBA gives (8*4+7)/8 = 4 and 1-bit gray
                // gives (1+7)/8 = 1.
                var bytesPerPixel = (this.channelCount * (int)colorsCosNumber.Value + 7) / 8;
                StreamFilters.DecodeInterlacedPng(source, this.imgWidth, this.imgHeight, bytesPerPixel, this.buffer);
            }
        }

        /// <summary>
        /// Builds the image XObject from the state Read left. For color types 4 and 6 it replaces
        /// buffer with the color-only stream.
        /// </summary>
        internal PdfCosStream CreateImage()
        {
            //init image xObject
            var xObject = new PdfCosStream();
            xObject[PdfNames.Subtype] = PdfNames.Image;
            xObject[PdfNames.Width] = new PdfCosNumber(this.imgWidth);
            xObject[PdfNames.Height] = new PdfCosNumber(this.imgHeight);
            xObject[PdfNames.BitsPerComponent] = new PdfCosNumber(this.channelCount);

            // Encoding and palette-index reading both start from the first decoded row.
            this.buffer.Position = 0;
            PdfBlockStream alphaData = null;

            //set color space of image
            switch (this.colorSpaceType)
            {
                case 0:
                    xObject[PdfNames.ColorSpace] = PdfNames.DeviceGray;
                    break;

                case 2:
                    xObject[PdfNames.ColorSpace] = PdfNames.DeviceRGB;
                    break;

                case 3:

                    var paletteStream = new PdfCosStream();
                    paletteStream.InternalStream = StreamFilters.FlateEncode(this.imageData);
                    paletteStream[PdfNames.Filter] = PdfNames.FlateDecode;

                    var indexedArray = new PdfCosArray();
                    indexedArray.Add(PdfNames.Indexed);
                    indexedArray.Add(PdfNames.DeviceRGB);
                    // Indexed takes the highest valid index, so a 48-byte palette of 16 RGB
                    // entries gives 15.
                    indexedArray.Add(new PdfCosNumber(this.imageData.Length / 3 - 1));
                    indexedArray.Add(paletteStream);

                    xObject[PdfNames.ColorSpace] = indexedArray;

                    // tRNS gives an alpha per palette index; each pixel's index is looked up to
                    // build one 8-bit alpha byte per pixel.
                    if (this.alphaData != null)
                    {
                        alphaData = new PdfBlockStream();

                        var palette = this.alphaData.ToArray();
                        // Packed row size in bytes, e.g. width 10 at 4 bits is (40+7)/8 = 5.
                        var rowSize = (this.imgWidth * this.channelCount + 7) / 8;
                        var row = new byte[rowSize];
                        for (var y = 0; y < this.imgHeight; y++)
                        {
                            var rowRead = this.buffer.Read(row, 0, rowSize);
                            for (var x = 0; x < this.imgWidth; x++)
                            {
                                // For x = 3 at 4 bits, bitPos is 12: byte 1, shift 8-4-4 = 0, mask
                                // 0xF, which selects the low nibble. An index beyond the bytes
                                // actually read gives -1.
                                var bitPos = x * this.channelCount;
                                var paletteIndex = bitPos / 8 < rowRead
                                    ? (row[bitPos / 8] >> (8 - this.channelCount - bitPos % 8)) & ((1 << this.channelCount) - 1)
                                    : -1;
                                // Indices past the end of the tRNS table, and missing ones, are
                                // treated as opaque (255).
                                if (paletteIndex >= 0 && paletteIndex < palette.Length)
                                {
                                    alphaData.WriteByte(palette[paletteIndex]);
                                }
                                else
                                {
                                    alphaData.WriteByte(255);
                                }
                            }
                        }

                        alphaData.Position = 0;
                        // Rewind again so the color data is encoded from its start after the rows
                        // were scanned.
                        this.buffer.Position = 0;
                    }
                    break;

                case 4:
                    alphaData = new PdfBlockStream();
                    this.buffer = SplitAlpha(this.buffer, alphaData);
                    xObject[PdfNames.ColorSpace] = PdfNames.DeviceGray;
                    break;

                case 6:
                    alphaData = new PdfBlockStream();
                    this.buffer = SplitAlpha(this.buffer, alphaData);
                    xObject[PdfNames.ColorSpace] = PdfNames.DeviceRGB;
                    break;
            }

            xObject[PdfNames.Filter] = PdfNames.FlateDecode;

            xObject.InternalStream = StreamFilters.FlateEncode(this.buffer);

            // The SMask is added only when some alpha was produced; SplitAlpha empties the alpha
            // stream when every pixel is opaque.
            if (alphaData != null && alphaData.Length > 0)
            {
                var smask = new PdfCosStream();
                smask[PdfNames.Width] = new PdfCosNumber(this.imgWidth);
                smask[PdfNames.Height] = new PdfCosNumber(this.imgHeight);
                // Alpha is always written as one byte per pixel, whatever the image bit depth.
                smask[PdfNames.BitsPerComponent] = new PdfCosNumber(8);
                smask[PdfNames.Filter] = PdfNames.FlateDecode;
                smask[PdfNames.Subtype] = PdfNames.Image;
                smask[PdfNames.ColorSpace] = PdfNames.DeviceGray;

                smask.InternalStream = StreamFilters.FlateEncode(alphaData);

                xObject[PdfNames.SMask] = smask;
            }

            return xObject;
        }

        /// <summary>
        /// Copies each pixel's color samples into a new stream and writes one alpha byte per pixel
        /// to alpha, reading whole source rows. Returns the color stream rewound to 0.
        /// </summary>
        private PdfBlockStream SplitAlpha(Stream source, Stream alpha)
        {
            var result = new PdfBlockStream();

            var hasNonTransparentPixel = false;

            var numChannels = this.colorSpaceType == 4 ? 1 : 3;
            // Row sizes with and without alpha, e.g. 8-bit RGBA of width 2: 4*2*8/8 = 8 source
            // bytes and 3*2*8/8 = 6 destination bytes.
            var rowSizeSrc = (numChannels + 1) * this.imgWidth * this.channelCount / 8;
            var rowSizeDest = numChannels * this.imgWidth * this.channelCount / 8;
            var src = new byte[rowSizeSrc];
            var dest = new byte[rowSizeDest];

            byte avalue = 255;

            while (source.Read(src, 0, src.Length) > 0)
            {
                for (var x = 0; x < this.imgWidth; x++)
                {
                    // In that example, for x = 1, 3 bytes move from source offset 4 to destination
                    // offset 3.
                    Array.Copy(src, x * (numChannels + 1) * this.channelCount / 8, dest, x * numChannels * this.channelCount / 8, numChannels * this.channelCount / 8);
                }

                if (alpha != null)
                {
                    for (var x = 0; x < this.imgWidth; x++)
                    {
                        if (this.channelCount == 8)
                        {
                            // At 8 bits the alpha byte directly follows the pixel's color samples.
                            avalue = src[x * (numChannels + 1) + numChannels];
                        }
                        if (this.channelCount == 16)
                        {
                            // At 16 bits the alpha sample is two bytes and only its high byte is
                            // written, reducing it to 8 bits.
                            var highByte = src[x * (numChannels + 1) * 16 / 8 + numChannels * 16 / 8];
                            var lowByte = src[x * (numChannels + 1) * 16 / 8 + numChannels * 16 / 8 + 1];

                            avalue = highByte;
                        }
                        alpha.WriteByte(avalue);

                        // Any alpha below 255 means the image needs the mask.
                        if (avalue != 255)
                        {
                            hasNonTransparentPixel = true;
                        }
                    }
                }

                result.Write(dest, 0, dest.Length);
            }

            if (!hasNonTransparentPixel)
            {
                //if PNG image don't have transparent pixel do not use it
                alpha.SetLength(0);
            }

            result.Position = 0;
            return result;
        }

        #endregion
    }
}
