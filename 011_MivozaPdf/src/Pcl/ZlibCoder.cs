namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.IO;
    using System.IO.Compression;

    /// <summary>
    /// Zlib (RFC 1950) compressor or decompressor writing into an output stream: ZlibMode.logID
    /// compresses, ZlibMode.childWindow decompresses. Data goes in through Write, Finish
    /// finishes it. The zlib header goes out with the first data, so a caller may take the output
    /// written after each call.
    /// </summary>
    internal class ZlibCoder
    {
        private readonly Stream output;
        private readonly ZlibMode mode;
        private readonly MemoryStream input = new MemoryStream();
        private DeflateStream deflater;
        private uint adlerA = 1;
        private uint adlerB = 0;
        private bool headerWritten;

        internal ZlibCoder(Stream output, ZlibMode mode, ZlibLevel level)
        {
            this.output = output;
            this.mode = mode;
            if (mode == ZlibMode.logID)
            {
                this.deflater = new DeflateStream(output, level == ZlibLevel.logID ? CompressionLevel.NoCompression : CompressionLevel.Optimal, true);
            }
        }

        /// <summary>
        /// Takes count bytes; returns how many of them were left unused (always 0: all are kept).
        /// </summary>
        internal int Write(byte[] buffer, int offset, int count)
        {
            if (this.mode == ZlibMode.logID)
            {
                for (int i = offset; i < offset + count; i++)
                {
                    this.adlerA = (this.adlerA + buffer[i]) % 65521;
                    this.adlerB = (this.adlerB + this.adlerA) % 65521;
                }

                this.WriteHeader();
                this.deflater.Write(buffer, offset, count);
            }
            else
            {
                this.input.Write(buffer, offset, count);
            }

            return 0;
        }

        /// <summary>
        /// Finishes: writes the rest of the compressed data and the checksum, or inflates what was
        /// given. Damaged compressed data yields what could be inflated before the damage.
        /// </summary>
        internal void Finish()
        {
            if (this.mode == ZlibMode.logID)
            {
                if (this.deflater != null)
                {
                    this.WriteHeader();
                    this.deflater.Dispose();
                    this.deflater = null;
                    uint adler = (this.adlerB << 16) | this.adlerA;
                    this.output.WriteByte((byte)(adler >> 24));
                    this.output.WriteByte((byte)(adler >> 16));
                    this.output.WriteByte((byte)(adler >> 8));
                    this.output.WriteByte((byte)adler);
                }

                return;
            }

            byte[] data = this.input.ToArray();
            int start = 0;
            if (data.Length >= 2 && (data[0] & 0x0F) == 8 && ((data[0] << 8) | data[1]) % 31 == 0)
            {
                start = (data[1] & 0x20) != 0 ? 6 : 2;
            }

            this.input.SetLength(0);
            if (start >= data.Length)
            {
                return;
            }

            byte[] buffer = new byte[4096];
            using (DeflateStream inflater = new DeflateStream(new MemoryStream(data, start, data.Length - start), CompressionMode.Decompress))
            {
                try
                {
                    int read;
                    while ((read = inflater.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        this.output.Write(buffer, 0, read);
                    }
                }
                catch (InvalidDataException)
                {
                }
            }
        }

        private void WriteHeader()
        {
            if (!this.headerWritten)
            {
                this.headerWritten = true;
                this.output.WriteByte(0x78);
                this.output.WriteByte(0x9C);
            }
        }

        internal void Flush()
        {
            this.output.Flush();
        }
    }
}
