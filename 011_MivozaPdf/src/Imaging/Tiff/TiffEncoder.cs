/*
 * Encode rewinds and copies the input samples, then builds the TIFF directory as four-number
 * entries, putting values that do not fit in an entry (several BitsPerSample shorts, the color
 * map) in a separate buffer. It then writes the header, directory, that buffer and the samples, in
 * that order. Offsets into the buffer assume a directory of exactly 13 slots, so the strip offset
 * is filled in only after the buffer is complete.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Imaging.Tiff
{
    /// <summary>
    /// Writes image samples as a baseline TIFF file (little-endian, one strip): gray, RGB, CMYK or
    /// palette samples uncompressed, and bilevel samples that CcittEncoder has compressed (Group
    /// 4).
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class TiffEncoder : ImageEncoder
    {
        [EditorBrowsable(EditorBrowsableState.Never)]
        public TiffEncoder(int width, int height, PdfStream input) : base(width, height, input)
        {
        }

        /// <summary>
        /// Gets or sets the TIFF photometric interpretation: 0 white is zero, 1 black is zero, 2
        /// RGB, 3 palette, 5 CMYK.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public short PhotometricInterpretation { get; set; }

        /// <summary>
        /// Gets or sets the palette of a palette image: red, green and blue bytes per entry.
        /// </summary>
        internal byte[] Palette { get; set; }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override void Encode(Stream outputStream)
        {
            // The input is rewound first, so the whole stream is encoded whatever its earlier
            // position.
            MemoryStream samples = new MemoryStream();
            this.input.Position = 0;
            this.input.CopyTo(samples);
            byte[] data = samples.ToArray();

            // RGB (2) gives 3 samples per pixel and CMYK (5) gives 4; gray and palette images give
            // 1.
            int samplesPerPixel = this.PhotometricInterpretation == 2 ? 3 : this.PhotometricInterpretation == 5 ? 4 : 1;
            // Bilevel gray samples come from CcittEncoder, already compressed with Group 4.
            bool group4 = this.bitsPerComponent == 1 && (this.PhotometricInterpretation == 0 || this.PhotometricInterpretation == 1);

            List<uint[]> entries = new List<uint[]>();
            MemoryStream extra = new MemoryStream();
            // 8 header bytes, a 2-byte entry count, 13 entries of 12 bytes and a 4-byte
            // next-directory offset: 8 + 2 + 156 + 4 = 170.
            int headerAndIfd = 8 + 2 + (13 * 12) + 4;

            entries.Add(Entry(256, 4, 1, (uint)this.width));
            entries.Add(Entry(257, 4, 1, (uint)this.height));
            if (samplesPerPixel == 1)
            {
                entries.Add(Entry(258, 3, 1, (uint)this.bitsPerComponent));
            }
            else
            {
                // Several SHORT values exceed the 4-byte value field, so the entry holds their
                // offset in the buffer instead; for RGB that is 3 shorts (6 bytes) at offset 170.
                entries.Add(Entry(258, 3, (uint)samplesPerPixel, (uint)(headerAndIfd + extra.Length)));
                for (int i = 0; i < samplesPerPixel; i++)
                {
                    WriteShort(extra, this.bitsPerComponent);
                }
            }

            entries.Add(Entry(259, 3, 1, group4 ? 4u : 1u));
            entries.Add(Entry(262, 3, 1, (uint)this.PhotometricInterpretation));
            // The index is kept so the real offset can be patched in once the buffer holds
            // everything.
            int stripOffsetIndex = entries.Count;
            entries.Add(Entry(273, 4, 1, 0));
            entries.Add(Entry(277, 3, 1, (uint)samplesPerPixel));
            entries.Add(Entry(278, 4, 1, (uint)this.height));
            entries.Add(Entry(279, 4, 1, (uint)data.Length));
            entries.Add(Entry(284, 3, 1, 1));
            if (group4)
            {
                // Tag 293 (T6Options) with 0 is written only for Group 4 data.
                entries.Add(Entry(293, 4, 1, 0));
            }

            if (this.PhotometricInterpretation == 3)
            {
                // With 8 bits there are 256 colors, so the map holds 768 shorts: all reds, then
                // all greens, then all blues.
                int colors = 1 << this.bitsPerComponent;
                entries.Add(Entry(320, 3, (uint)(3 * colors), (uint)(headerAndIfd + extra.Length)));
                byte[] palette = this.Palette ?? new byte[0];
                for (int channel = 0; channel < 3; channel++)
                {
                    for (int i = 0; i < colors; i++)
                    {
                        int index = (3 * i) + channel;
                        // Scaling by 257 maps byte 255 to 65535; entries past the end of Palette
                        // become 0.
                        WriteShort(extra, index < palette.Length ? palette[index] * 257 : 0);
                    }
                }
            }

            entries[stripOffsetIndex][3] = (uint)(headerAndIfd + extra.Length);

            BinaryWriter writer = new BinaryWriter(outputStream);
            // "II" marks little-endian order and 42 identifies TIFF; the directory starts at
            // offset 8.
            writer.Write(new byte[] { 0x49, 0x49, 42, 0 });
            writer.Write((uint)8);
            writer.Write((ushort)entries.Count);
            foreach (uint[] entry in entries)
            {
                writer.Write((ushort)entry[0]);
                writer.Write((ushort)entry[1]);
                writer.Write(entry[2]);
                // A single SHORT sits in the first two bytes of the value field, padded with a
                // zero short.
                if (entry[1] == 3 && entry[2] == 1)
                {
                    writer.Write((ushort)entry[3]);
                    writer.Write((ushort)0);
                }
                else
                {
                    writer.Write(entry[3]);
                }
            }

            // Unused entry slots keep the data offsets computed for 13 entries.
            for (int i = entries.Count; i < 13; i++)
            {
                writer.Write(new byte[12]);
            }

            // A next-directory offset of 0 ends the chain, and the buffer follows directly, as the
            // computed offsets expect.
            writer.Write((uint)0);
            writer.Write(extra.ToArray());
            writer.Write(data);
            writer.Flush();
        }

        /// <summary>
        /// Type 3 is SHORT and 4 is LONG in TIFF.
        /// </summary>
        private static uint[] Entry(uint tag, uint type, uint count, uint value)
        {
            return new uint[] { tag, type, count, value };
        }

        /// <summary>
        /// Low byte first, matching the little-endian header; only the low 16 bits are kept.
        /// </summary>
        private static void WriteShort(Stream stream, int value)
        {
            stream.WriteByte((byte)value);
            stream.WriteByte((byte)(value >> 8));
        }
    }
}
