using System.IO;
using BitMiracle.LibTiff.Classic;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core.Filters
{
    /// <summary>
    /// CCITT Group 4 encoder of bilevel images, over BitMiracle.LibTiff.NET. The input holds rows of one bit per
    /// pixel, each row starting on a byte; 1 bits are coded as black runs and 0 bits as white runs, so the data reads
    /// back the same under /CCITTFaxDecode with /BlackIs1 true, or as a TIFF whose photometric value tells the color
    /// of 0.
    /// </summary>
    internal class CcittEncoder
    {
        private readonly int width;
        private readonly int height;
        private readonly PdfStream input;

        internal CcittEncoder(int width, int height, PdfStream input)
        {
            this.width = width;
            this.height = height;
            this.input = input;
        }

        internal PdfStream Encode()
        {
            int rowBytes = (this.width + 7) / 8;
            byte[] samples = new byte[rowBytes * this.height];
            this.input.Position = 0;
            int length = 0;
            int read;
            while (length < samples.Length && (read = this.input.Read(samples, length, samples.Length - length)) > 0)
            {
                length += read;
            }

            MemoryStream tiffData = new MemoryStream();
            using (Tiff tiff = CcittFaxDecoder.OpenBilevelWriter(tiffData, this.width, this.height, Compression.CCITTFAX4))
            {
                if (tiff.WriteEncodedStrip(0, samples, samples.Length) < 0 || !tiff.WriteDirectory())
                {
                    throw new PdfInvalidDataException("The bilevel image could not be encoded with CCITT Group 4.");
                }
            }

            tiffData.Position = 0;
            PdfBlockStream output = new PdfBlockStream();
            using (Tiff tiff = Tiff.ClientOpen("g4", "r", tiffData, new CcittFaxDecoder.KeptTiffStream()))
            {
                byte[] coded = new byte[(int)tiff.RawStripSize(0)];
                tiff.ReadRawStrip(0, coded, 0, coded.Length);
                output.Write(coded, 0, coded.Length);
            }

            output.Position = 0;
            return output;
        }
    }
}
