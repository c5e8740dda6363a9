namespace Mivoza.Pdf.Pcl {
    using System.IO;

    /// <summary>
    /// Reads big-endian integers using one reused 8-byte buffer.
    /// </summary>
    internal class BigEndianReader : EndianReader {
        private byte[] buffer;

        internal BigEndianReader(Stream stream)
            : base(stream) {
            this.buffer = new byte[8];
        }

        internal override short ReadInt16() {
            this.stream.Read(buffer, 0, 2);
            // The high byte comes first. For example, bytes 0x01 0x02 give 0x0102 = 258.
            return (short)((buffer[1]) + (buffer[0] * 0x100));
        }

        internal override ushort ReadUInt16() {
            this.stream.Read(buffer, 0, 2);
            return (ushort)((buffer[1]) + (buffer[0] * 0x100));
        }

        internal override int ReadInt32() {
            this.stream.Read(buffer, 0, 4);
            // For example, bytes 00 00 01 00 give 256.
            return (buffer[3]) + (buffer[2] * 0x100) + (buffer[1] * 0x10000) + (buffer[0] * 0x1000000);
        }

        internal override uint ReadUInt32() {
            this.stream.Read(buffer, 0, 4);
            return (uint)((buffer[3]) + (buffer[2] * 0x100u) + (buffer[1] * 0x10000u) + (buffer[0] * 0x1000000u));
        }
    }
}
