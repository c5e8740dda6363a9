/*
 * Compresses one or more input streams into a zlib stream written to the given output. Call
 * Compress any number of times, then Finish once, which writes the checksum and rewinds the output
 * for reading.
 */
using System.IO;

using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Pcl
{
    internal class ZlibCompressor
    {
        private Stream stream;
        private ZlibCoder deflater;
        private byte[] buffer = new byte[1 << 14];

        internal ZlibCompressor(Stream stream)
        {
            this.stream = stream;
            // A level other than ZlibLevel.logID makes ZlibCoder use optimal compression.
            deflater = new ZlibCoder(stream, ZlibMode.logID, ZlibLevel.activeValues);
        }

        internal void Compress(Stream input)
        {
            int read = input.Read(buffer, 0, buffer.Length);
            while (read > 0)
            {
                deflater.Write(buffer, 0, read);
                read = input.Read(buffer, 0, buffer.Length);
            }
        }

        internal void Finish()
        {
            deflater.Finish();
            deflater.Flush();
            // The output must be seekable for this rewind.
            stream.Position = 0;
        }
    }
}
