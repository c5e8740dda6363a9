namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core;
    using System.IO;

    /// <summary>
    /// Implements <see cref="EndianReader" />.
    /// </summary>
    internal class LittleEndianReader : EndianReader
    {
        /// <summary>
        /// Shared array.
        /// </summary>
        private byte[] buffer;

        /// <summary>
        /// Initializes new instance of <see cref="LittleEndianReader" />.
        /// </summary>
        /// <param name="stream">Base stream.</param>
        internal LittleEndianReader(Stream stream)
            : base(stream)
        {
            // One eight-byte scratch array is reused by every read, so an instance must not be
            // shared between concurrent readers.
            this.buffer = new byte[8];
        }

        /// <summary>
        /// Reads two bytes from stream and advances the position by two bytes.
        /// </summary>
        /// <returns>
        /// The little-endian signed 16-bit value.
        /// </returns>
        internal override short ReadInt16()
        {
            this.stream.Read(this.buffer, 0, 2);
            // Little-endian: bytes 34 12 give 0x1234. Bytes FF FF give 65535, which the cast to
            // short turns into -1.
            return (short)(this.buffer[0] + this.buffer[1] * 256);
        }

        /// <summary>
        /// Reads two bytes from stream and advances the position by two bytes.
        /// </summary>
        /// <returns>
        /// The little-endian unsigned 16-bit value.
        /// </returns>
        internal override ushort ReadUInt16()
        {
            this.stream.Read(this.buffer, 0, 2);
            return (ushort)(this.buffer[0] + this.buffer[1] * 256);
        }

        /// <summary>
        /// Reads four bytes from stream and advances the position by four bytes.
        /// </summary>
        /// <returns>
        /// The little-endian signed 32-bit value.
        /// </returns>
        internal override int ReadInt32()
        {
            this.stream.Read(this.buffer, 0, 4);
            // The top byte times 2^24 wraps in unchecked int arithmetic, so the result is the
            // two's-complement value: FF FF FF FF gives -1.
            return this.buffer[0] + this.buffer[1] * 256 + this.buffer[2] * 256 * 256 + this.buffer[3] * 256 * 256 * 256;
        }

        /// <summary>
        /// Reads four bytes from stream and advances the position by four bytes.
        /// </summary>
        /// <returns>
        /// The little-endian unsigned 32-bit value.
        /// </returns>
        internal override uint ReadUInt32()
        {
            this.stream.Read(this.buffer, 0, 4);
            // The uint multipliers keep the whole sum unsigned: FF FF FF FF gives 4294967295.
            return this.buffer[0] + this.buffer[1] * 256u + this.buffer[2] * 256u * 256u + this.buffer[3] * 256u * 256u * 256u;
        }
    }
}
