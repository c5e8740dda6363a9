/*
 * Holds the bytes of a TrueType font or font collection and picks one font out of a collection.
 * The constructor copies the stream into data and calls SelectFont, which sets fontOffset from the
 * collection's offset table when the bytes begin with the ttcf tag. Setting FontIndex runs
 * SelectFont again. FontProgram hands back the bytes unchanged when fontOffset is zero, or builds
 * a standalone font from the selected font's table directory.
 */
namespace Mivoza.Pdf.Pcl
{
    using System.IO;

    /// <summary>
    /// A TrueType font read from a stream: a single font file, or one font (FontIndex) of a
    /// TrueType collection.
    /// </summary>
    internal class TrueTypeFontFile : TrueTypeFont
    {
        private int fontIndex;

        internal TrueTypeFontFile(Stream stream)
        {
            // The stream is rewound and read whole, so it must be seekable; from then on only the
            // copied bytes are used.
            MemoryStream copy = new MemoryStream();
            stream.Position = 0;
            stream.CopyTo(copy);
            this.data = copy.ToArray();
            this.SelectFont();
        }

        /// <summary>
        /// Gets or sets the font of a collection that is read.
        /// </summary>
        internal int FontIndex
        {
            get
            {
                return this.fontIndex;
            }

            set
            {
                this.fontIndex = value;
                this.SelectFont();
            }
        }

        /// <summary>
        /// The font program; the font of a collection is copied out into a file of its own.
        /// </summary>
        protected override byte[] FontProgram()
        {
            // SelectFont sets no offset when there is no ttcf tag, so zero stands for a single
            // font file and the bytes are returned as read.
            if (this.fontOffset == 0)
            {
                return this.data;
            }

            // The big-endian table count sits at bytes 4 and 5 of the selected offset table, and
            // each directory entry takes 16 bytes after a 12-byte header, so 10 tables give a
            // 172-byte header.
            int numTables = (this.data[this.fontOffset + 4] << 8) | this.data[this.fontOffset + 5];
            int headerLength = 12 + (16 * numTables);
            MemoryStream program = new MemoryStream();
            program.Write(this.data, this.fontOffset, headerLength);
            byte[] result = null;
            int position = headerLength;
            MemoryStream tables = new MemoryStream();
            for (int i = 0; i < numTables; i++)
            {
                int entry = this.fontOffset + 12 + (16 * i);
                // Offset and length are big-endian 32-bit values at bytes 8 and 12 of the entry,
                // and the offset counts from the start of the whole collection.
                int offset = (this.data[entry + 8] << 24) | (this.data[entry + 9] << 16) | (this.data[entry + 10] << 8) | this.data[entry + 11];
                int length = (this.data[entry + 12] << 24) | (this.data[entry + 13] << 16) | (this.data[entry + 14] << 8) | this.data[entry + 15];
                tables.Write(this.data, offset, length);
                // Each table is padded to a 4-byte boundary so the next one starts aligned; with a
                // 172-byte header, a 6-byte first table is placed at 172 and the next one at 180.
                while (tables.Length % 4 != 0)
                {
                    tables.WriteByte(0);
                }

                result = program.GetBuffer();
                int newOffset = position;
                // The new offset is written over the copied entry inside program's own buffer,
                // where the header write placed the directory.
                int at = 12 + (16 * i) + 8;
                result[at] = (byte)(newOffset >> 24);
                result[at + 1] = (byte)(newOffset >> 16);
                result[at + 2] = (byte)(newOffset >> 8);
                result[at + 3] = (byte)newOffset;
                position = headerLength + (int)tables.Length;
            }

            tables.WriteTo(program);
            return program.ToArray();
        }

        private void SelectFont()
        {
            // The bytes count as a collection only when they carry the ttcf tag in their first
            // four bytes; any other data leaves fontOffset as it was.
            bool collection = this.data.Length > 12 && this.data[0] == 't' && this.data[1] == 't' && this.data[2] == 'c' && this.data[3] == 'f';
            if (collection)
            {
                // The member font offsets follow the 12-byte collection header at four bytes each;
                // FontIndex 2 reads bytes 20 to 23.
                int entry = 12 + (4 * this.fontIndex);
                this.fontOffset = (this.data[entry] << 24) | (this.data[entry + 1] << 16) | (this.data[entry + 2] << 8) | this.data[entry + 3];
            }
        }
    }
}
