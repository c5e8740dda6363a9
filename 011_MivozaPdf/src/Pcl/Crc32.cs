namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// CRC-32 (ISO 3309, as PNG chunks use it), computed over the bytes given in turn.
    /// </summary>
    internal class Crc32
    {
        private static readonly uint[] table = CreateTable();
        private uint crc = 0xFFFFFFFF;

        private static uint[] CreateTable()
        {
            uint[] result = new uint[256];
            for (uint n = 0; n < 256; n++)
            {
                uint c = n;
                for (int k = 0; k < 8; k++)
                {
                    c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
                }

                result[n] = c;
            }

            return result;
        }

        /// <summary>
        /// Adds count bytes of data from offset.
        /// </summary>
        internal void Update(byte[] data, int offset, int count)
        {
            for (int i = offset; i < offset + count; i++)
            {
                this.crc = table[(this.crc ^ data[i]) & 0xFF] ^ (this.crc >> 8);
            }
        }

        /// <summary>
        /// The CRC of the bytes added so far.
        /// </summary>
        internal long Value
        {
            get { return this.crc ^ 0xFFFFFFFF; }
        }
    }
}
