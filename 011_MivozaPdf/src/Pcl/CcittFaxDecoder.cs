namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.IO;
    using BitMiracle.LibTiff.Classic;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;

    /// <summary>
    /// CCITT fax (/CCITTFaxDecode) decoder of the stream filters, over BitMiracle.LibTiff.NET: the coded data is put
    /// in a TIFF of its own in memory and read back as rows of one bit per pixel, 0 for black unless /BlackIs1.
    /// </summary>
    internal class CcittFaxDecoder
    {
        private readonly int k;
        private readonly int columns;
        private readonly int rows;
        private readonly bool blackIs1;
        private readonly bool encodedByteAlign;

        static CcittFaxDecoder()
        {
            Tiff.SetErrorHandler(new Messages());
        }

        internal CcittFaxDecoder(PdfCosDictionary decodeParams)
        {
            this.columns = 1728;
            if (decodeParams != null)
            {
                this.k = decodeParams.GetKeyValueAsInteger(PdfNames.K, 0);
                this.columns = decodeParams.GetKeyValueAsInteger(PdfNames.Columns, 1728);
                this.rows = decodeParams.GetKeyValueAsInteger(PdfNames.Rows, 0);
                this.blackIs1 = decodeParams.GetKeyValueAsBool("/BlackIs1", false);
                this.encodedByteAlign = decodeParams.GetKeyValueAsBool("/EncodedByteAlign", false);
            }
        }

        internal void Decode(Stream input, PdfBlockStream output)
        {
            Messages.Last = null;
            MemoryStream coded = new MemoryStream();
            input.CopyTo(coded);
            byte[] data = coded.ToArray();
            if (this.columns <= 0)
            {
                throw new PdfInvalidDataException("Invalid CCITT parameters: /Columns " + this.columns + ".");
            }

            // LibTiff reads Group 3 data at its EOL codes, or Modified Huffman rows on byte boundaries.
            Compression compression = Compression.CCITTFAX4;
            if (this.k >= 0)
            {
                if (StartsWithEndOfLine(data))
                {
                    compression = Compression.CCITTFAX3;
                }
                else if (this.k == 0 && this.encodedByteAlign)
                {
                    compression = Compression.CCITTRLE;
                }
                else
                {
                    throw new PdfUnsupportedDataException("CCITT Group 3 data without end-of-line codes is not supported.");
                }
            }

            // Without /Rows every row is read until the data ends; a row can't take less than one bit.
            int height = this.rows > 0 ? this.rows : (8 * data.Length) + 1;
            MemoryStream tiffData = new MemoryStream();
            using (Tiff tiff = OpenBilevelWriter(tiffData, this.columns, height, compression))
            {
                if (compression == Compression.CCITTFAX3)
                {
                    tiff.SetField(TiffTag.GROUP3OPTIONS, (this.k > 0 ? Group3Opt.ENCODING2D : 0) | (this.encodedByteAlign ? Group3Opt.FILLBITS : 0));
                }

                tiff.WriteRawStrip(0, data, data.Length);
                tiff.WriteDirectory();
            }

            tiffData.Position = 0;
            byte[] row = new byte[(this.columns + 7) / 8];
            using (Tiff tiff = Tiff.ClientOpen("ccitt", "r", tiffData, new KeptTiffStream()))
            {
                for (int y = 0; y < height; y++)
                {
                    Messages.Last = null;
                    bool read = tiff.ReadScanline(row, y);
                    if (!read || Messages.Last != null)
                    {
                        // Data that ends is the end of an image of unknown height, after its first row.
                        if (this.rows <= 0 && y > 0)
                        {
                            break;
                        }

                        throw new PdfInvalidDataException("Invalid CCITT data at row " + y + ": " + Messages.Last);
                    }

                    if (!this.blackIs1)
                    {
                        for (int i = 0; i < row.Length; i++)
                        {
                            row[i] = (byte)~row[i];
                        }
                    }

                    output.Write(row, 0, row.Length);
                }
            }
        }

        /// <summary>
        /// Called between the strips of a TIFF image; the decoder keeps no memory from one strip to the next.
        /// </summary>
        internal void Reset()
        {
        }

        /// <summary>
        /// Opens an in-memory TIFF of one bilevel strip (white is zero) for writing; the stream stays open when the
        /// TIFF is closed.
        /// </summary>
        internal static Tiff OpenBilevelWriter(MemoryStream data, int width, int height, Compression compression)
        {
            Tiff tiff = Tiff.ClientOpen("ccitt", "w", data, new KeptTiffStream());
            tiff.SetField(TiffTag.IMAGEWIDTH, width);
            tiff.SetField(TiffTag.IMAGELENGTH, height);
            tiff.SetField(TiffTag.BITSPERSAMPLE, 1);
            tiff.SetField(TiffTag.SAMPLESPERPIXEL, 1);
            tiff.SetField(TiffTag.ROWSPERSTRIP, height);
            tiff.SetField(TiffTag.COMPRESSION, compression);
            tiff.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISWHITE);
            return tiff;
        }

        private static bool StartsWithEndOfLine(byte[] data)
        {
            // An EOL code is eleven or more zero bits and a one; no run code starts with as many zeros.
            int zeros = 0;
            for (int i = 0; i < data.Length * 8; i++)
            {
                if ((data[i / 8] & (0x80 >> (i % 8))) != 0)
                {
                    return zeros >= 11;
                }

                zeros++;
            }

            return false;
        }

        /// <summary>
        /// Keeps the memory stream open when LibTiff closes the TIFF.
        /// </summary>
        internal class KeptTiffStream : TiffStream
        {
            public override void Close(object clientData)
            {
            }
        }

        /// <summary>
        /// Takes LibTiff's errors and warnings (for example the end of data inside a row) so the decoder can report
        /// them with the library's exception; they would otherwise be written to the console.
        /// </summary>
        private class Messages : TiffErrorHandler
        {
            [ThreadStatic]
            internal static string Last;

            public override void ErrorHandler(Tiff tif, string method, string format, params object[] args)
            {
                Last = string.Format(format, args);
            }

            public override void WarningHandler(Tiff tif, string method, string format, params object[] args)
            {
                Last = string.Format(format, args);
            }
        }
    }
}
