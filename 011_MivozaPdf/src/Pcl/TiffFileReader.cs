namespace Mivoza.Pdf.Pcl
{
    using System.Collections.Generic;
    using System.IO;
    using Mivoza.Pdf.Imaging.Tiff;

    /// <summary>
    /// TIFF file reader: reads the header and every image file directory of the file into a frame
    /// decoder (TiffFrameDecoder) whose fields are keyed by tag.
    /// </summary>
    internal class TiffFileReader
    {
        /// <summary>
        /// Holds the frames of the TIFF file, one per image file directory.
        /// </summary>
        private List<TiffFrameDecoder> frames;

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        internal TiffFileReader()
        {
            this.frames = new List<TiffFrameDecoder>();
        }

        /// <summary>
        /// Gets the frames of the TIFF file.
        /// </summary>
        internal List<TiffFrameDecoder> Frames { get { return this.frames; } }

        /// <summary>
        /// Reads every frame of a TIFF file together with its strips.
        /// </summary>
        /// <param name="stream">TIFF file stream.</param>
        internal void Read(Stream stream)
        {
            this.Read(stream, 0, false, false);
        }

        /// <summary>
        /// Reads the frames of a TIFF file.
        /// </summary>
        /// <param name="stream">TIFF file stream; with lazy encoding it must stay open until the image is written.</param>
        /// <param name="frameIndex">The frame kept when only one frame is read.</param>
        /// <param name="singleFrame">Whether only the frame at frameIndex is kept.</param>
        /// <param name="lazyEncoding">Whether the strips are read when the image is written rather than now.</param>
        internal void Read(Stream stream, int frameIndex, bool singleFrame, bool lazyEncoding)
        {
            this.frames.Clear();
            stream.Seek(0, SeekOrigin.Begin);
            int byteOrder1 = stream.ReadByte();
            int byteOrder2 = stream.ReadByte();
            EndianReader reader;
            if (byteOrder1 == 'I' && byteOrder2 == 'I') { reader = new LittleEndianReader(stream); }
            else if (byteOrder1 == 'M' && byteOrder2 == 'M') { reader = new BigEndianReader(stream); }
            else { throw new TiffDecodeException("Invalid TIFF image, unknown byte order."); }

            if (reader.ReadUInt16() != 42) { throw new TiffDecodeException("Invalid TIFF image, unknown TIFF signature."); }

            HashSet<long> directories = new HashSet<long>();
            long directoryOffset = reader.ReadUInt32();
            while (directoryOffset != 0 && directoryOffset + 2 <= stream.Length && directories.Add(directoryOffset))
            {
                stream.Seek(directoryOffset, SeekOrigin.Begin);
                TiffFrameDecoder frame = new TiffFrameDecoder(reader, lazyEncoding);
                int entryCount = reader.ReadUInt16();
                for (int i = 0; i < entryCount; i++)
                {
                    TiffField field = new TiffField();
                    field.Tag = (TiffFieldTag)reader.ReadUInt16();
                    int type = reader.ReadUInt16();
                    field.Type = (TiffFieldType)type;
                    field.Count = (int)reader.ReadUInt32();

                    // A single value that fits in the four value bytes stands there, left-justified;
                    // otherwise the four bytes hold the offset of the values.
                    long valuePosition = stream.Position;
                    if (field.Count == 1 && (type == 1 || type == 2 || type == 6 || type == 7)) { field.Value = (uint)reader.ReadByte(); }
                    else if (field.Count == 1 && (type == 3 || type == 8)) { field.Value = reader.ReadUInt16(); }
                    else { field.Value = reader.ReadUInt32(); }
                    stream.Seek(valuePosition + 4, SeekOrigin.Begin);

                    frame.Fields[field.Tag] = field;
                }

                directoryOffset = reader.ReadUInt32();
                long nextDirectoryPosition = stream.Position;
                if (!lazyEncoding) { frame.ReadStrips(); }
                frame.ReadColormap();
                frame.ReadBitsPerSample();
                frame.ReadExtraSamples();

                this.frames.Add(frame);
                stream.Seek(nextDirectoryPosition, SeekOrigin.Begin);
            }

            if (singleFrame)
            {
                TiffFrameDecoder selected = frameIndex >= 0 && frameIndex < this.frames.Count ? this.frames[frameIndex] : null;
                this.frames.Clear();
                if (selected != null) { this.frames.Add(selected); }
            }
        }
    }
}
