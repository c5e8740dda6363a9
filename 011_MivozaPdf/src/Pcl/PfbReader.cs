/*
 * Unpacks a PFB font file by reading three segments in order, each with a 0x80 marker, a type byte
 * and a four-byte length header, and copying their bodies back to back into one PdfBlockStream.
 * The header lengths are returned through lengths.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.IO;
    using Mivoza.Pdf;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Encodings;

    internal class PfbReader
    {
        public PfbReader()
        {
        }

        internal static PdfBlockStream Read(Stream stream, out int[] lengths)
        {
            int streamSize = (int)stream.Length;
            int length;
            PdfBlockStream fontBinaryStream = new PdfBlockStream();
            lengths = new int[3];

            // The segment types must be 1, 2, 1 in that order; any other marker or type throws.
            int[] types = new int[] { 1, 2, 1 };
            for (int ii = 0; ii < 3; ii++)
            {
                if (stream.ReadByte() != 0x80)
                {
                    throw new Exception("Section " + ii + " identifier is invalid in PDF stream");
                }

                if (stream.ReadByte() != types[ii])
                {
                    throw new Exception("Section " + ii + " type is invalid in PFB stream");
                }

                // The length bytes are combined low byte first, so 00 01 00 00 gives 256.
                length = stream.ReadByte();
                length += stream.ReadByte() << 8;
                length += stream.ReadByte() << 16;
                length += stream.ReadByte() << 24;
                lengths[ii] = length;

                if (ii == 2)
                {
                    // For the third segment, the copy length is recomputed as all bytes after the
                    // three six-byte headers and the first two bodies, while lengths[2] keeps the
                    // header value. For example, a 1000-byte file with lengths 300 and 500 copies
                    // 182 bytes.
                    length = streamSize - 6 - 6 - 6 - lengths[0] - lengths[1];
                }

                if (length < 0 || length > streamSize - stream.Position)
                {
                    throw new Exception("Section " + ii + " length is invalid in PFB stream");
                }

                byte[] fontBinaryBytes = new byte[length];
                stream.Read(fontBinaryBytes, 0, fontBinaryBytes.Length);
                fontBinaryStream.Write(fontBinaryBytes, 0, length);
            }

            return fontBinaryStream;
        }
    }
}
