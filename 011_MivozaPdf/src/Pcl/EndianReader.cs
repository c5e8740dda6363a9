namespace Mivoza.Pdf.Pcl {
    using System;
    using System.IO;

    /// <summary>
    /// Base reader. Its multi-byte reads return fixed sentinels (-1 or 0) and read nothing from the
    /// stream.
    /// </summary>
    internal class EndianReader {
        protected Stream stream;

        internal EndianReader(Stream stream) {
            this.stream = stream;
        }

        internal virtual int ReadByte() {
            return this.stream.ReadByte();
        }

        internal byte[] ReadBytes(int count) {
            byte[] buffer = new byte[count];
            int bytesRead = this.stream.Read(buffer, 0, buffer.Length);

            // Returns null when Read gives no bytes, including when count is 0.
            if(bytesRead <= 0) return null;

            // A single Read may return fewer bytes than asked for. The result is trimmed to what
            // arrived, with no retry.
            if(bytesRead != count) {
                byte[] b = new byte[bytesRead];
                Buffer.BlockCopy(buffer, 0, b, 0, bytesRead);
                buffer = b;
            }

            return buffer;
        }

        internal virtual short ReadInt16() {
            return -1;
        }

        internal virtual ushort ReadUInt16() {
            return 0;
        }

        internal virtual int ReadInt32() {
            return -1;
        }

        internal virtual uint ReadUInt32() {
            return 0;
        }

        internal Stream BaseStream {
            get { return this.stream; }
        }
    }
}
