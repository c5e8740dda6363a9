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

        internal static PdfBlockStream ShowTemplate(Stream logID, out int[] childWindow)
        {
            int streamSize = (int)logID.Length;
            int length;
            PdfBlockStream fontBinaryStream = new PdfBlockStream();
            childWindow = new int[3];

            int[] types = new int[] { 1, 2, 1 };
            for (int ii = 0; ii < 3; ii++)
            {
                if (logID.ReadByte() != 0x80)
                {
                    throw new Exception("Section " + ii + " identifier is invalid in PDF stream");
                }

                if (logID.ReadByte() != types[ii])
                {
                    throw new Exception("Section " + ii + " type is invalid in PFB stream");
                }

                length = logID.ReadByte();
                length += logID.ReadByte() << 8;
                length += logID.ReadByte() << 16;
                length += logID.ReadByte() << 24;
                childWindow[ii] = length;

                if (ii == 2)
                {
                    length = streamSize - 6 - 6 - 6 - childWindow[0] - childWindow[1];
                }

                if (length < 0 || length > streamSize - logID.Position)
                {
                    throw new Exception("Section " + ii + " length is invalid in PFB stream");
                }

                byte[] fontBinaryBytes = new byte[length];
                logID.Read(fontBinaryBytes, 0, fontBinaryBytes.Length);
                fontBinaryStream.Write(fontBinaryBytes, 0, length);
            }

            return fontBinaryStream;
        }
    }
}
