#if PCL || NETSTANDARD1_3 || NET45
using System;
using System.IO;
namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Represents printer font metrics reader.
    /// </summary>
    internal class PfmReader
    {
        /// <summary>
        /// Font file name.
        /// </summary>
        protected string fileName;

        /// <summary>
        /// Creates reader for the specified font file.
        /// </summary>
        /// <param name="fileName">Font file name.</param>
        internal PfmReader(string fileName)
        {
            this.fileName = fileName;
        }

        internal Type1FontMetrics Read(Stream stream)
        {
            LittleEndianReader reader = new LittleEndianReader(stream);
            PfmHeader
                header = ReadHeader(reader);

            PfmExtendedTextMetrics
                metrics = ReadExtendedTextMetrics(reader, (long)header.extMetricsOffset);
            string fontName = ReadName(reader, (long)(header.driverInfo));

            int
                nameStart, nameEnd;
            if (fontName == "")
            {
                nameStart = this.fileName.LastIndexOf("\\");
                nameStart = nameStart == -1 ? 0 : nameStart + 1;

                nameEnd = this.fileName.LastIndexOf(".");
                nameEnd = (nameEnd == -1) ? this.fileName.Length : nameEnd;

                fontName = this.fileName.Substring(nameStart, nameEnd - nameStart);
            }

            int[]
            widths = ReadWidths(reader, (long)(header.extentTable), header.firstChar, header.lastChar);

            Type1FontMetrics
                result = new Type1FontMetrics();

            result.FontName = fontName;
            result.IsFixedPitch = (((header.pitchAndFamily & 1) != 1) && (header.averageWidth != header.maxWidth)) ? false : true;
            result.Ascender = header.ascent;
            result.CapHeight = metrics.capHeight;
            result.Descender = metrics.lowerCaseDescent;
            result.FontBBox = new double[4] { (result.IsFixedPitch ? -20 : -100), -(metrics.lowerCaseDescent + 5), header.maxWidth + 10, header.ascent + 5 };
            result.ItalicAngle = metrics.slant / 10f;
            result.StdVW = 80;
            result.XHeight = metrics.xHeight;
            result.FirstChar = header.firstChar;
            result.LastChar = header.lastChar;
            double
                spaceWidth = 0d;
            for (int code = header.firstChar; code <= header.lastChar; code++)
            {
                result.Widths[code] = widths[code - header.firstChar];
                if (code == 32)
                    spaceWidth = widths[code - header.firstChar];
            }
            result.SpaceWidth = spaceWidth;
            return result;
        }


        private PfmHeader ReadHeader(EndianReader reader)
        {
            PfmHeader
                header = new PfmHeader();
            header.version = reader.ReadUInt16();
            header.size = reader.ReadUInt32();
            header.copyright = reader.ReadBytes(60);
            header.type = reader.ReadUInt16();
            header.points = reader.ReadUInt16();
            header.verticalResolution = reader.ReadUInt16();
            header.horizontalResolution = reader.ReadUInt16();
            header.ascent = reader.ReadUInt16();
            header.internalLeading = reader.ReadUInt16();
            header.externalLeading = reader.ReadUInt16();
            header.italic = (byte)reader.ReadByte();
            header.underline = (byte)reader.ReadByte();
            header.strikeOut = (byte)reader.ReadByte();
            header.weight = reader.ReadUInt16();
            header.charSet = (byte)reader.ReadByte();
            header.pixelWidth = reader.ReadUInt16();
            header.pixelHeight = reader.ReadUInt16();
            header.pitchAndFamily = (byte)reader.ReadByte();
            header.averageWidth = reader.ReadUInt16();
            header.maxWidth = reader.ReadUInt16();
            header.firstChar = (byte)reader.ReadByte();
            header.lastChar = (byte)reader.ReadByte();
            header.defaultChar = (byte)reader.ReadByte();
            header.breakChar = (byte)reader.ReadByte();
            header.widthBytes = reader.ReadUInt16();
            header.device = reader.ReadUInt32();
            header.face = reader.ReadUInt32();
            header.bitsPointer = reader.ReadUInt32();
            header.bitsOffset = reader.ReadUInt32();
            header.sizeFields = reader.ReadUInt16();
            header.extMetricsOffset = reader.ReadUInt32();
            header.extentTable = reader.ReadUInt32();
            header.originTable = reader.ReadUInt32();
            header.pairKernTable = reader.ReadUInt32();
            header.trackKernTable = reader.ReadUInt32();
            header.driverInfo = reader.ReadUInt32();
            return header;
        }
        private PfmExtendedTextMetrics ReadExtendedTextMetrics(EndianReader reader, long offset)
        {
            reader.BaseStream.Seek(offset, SeekOrigin.Begin);
            PfmExtendedTextMetrics
                metrics = new PfmExtendedTextMetrics();
            metrics.size = reader.ReadUInt16();
            metrics.scaleData = reader.ReadBytes(12);
            metrics.capHeight = reader.ReadUInt16();
            metrics.xHeight = reader.ReadUInt16();
            metrics.lowerCaseAscent = reader.ReadUInt16();
            metrics.lowerCaseDescent = reader.ReadUInt16();
            metrics.slant = reader.ReadInt16();
            metrics.superScript = reader.ReadInt16();
            metrics.subScript = reader.ReadInt16();
            metrics.superScriptSize = reader.ReadInt16();
            metrics.subScriptSize = reader.ReadInt16();
            metrics.underlineOffset = reader.ReadInt16();
            metrics.underlineWidth = reader.ReadInt16();
            return metrics;
        }

        private string ReadName(EndianReader reader, long offset)
        {
            reader.BaseStream.Seek(offset, SeekOrigin.Begin);

            byte[] buffer;
            buffer = reader.ReadBytes(256);

            int length = 0;
            for (; length < 256; length++)
            {
                if (buffer[length] == 0)
                    break;
            }

            string
                name = PdfDocEncoding.Instance.GetString(buffer, 0, length);
            return name;
        }
        private int[] ReadWidths(EndianReader reader, long offset, byte firstChar, byte lastChar)
        {
            int[] widths = new int[lastChar - firstChar + 1];
            reader.BaseStream.Seek(offset, SeekOrigin.Begin);

            for (int i = 0; i < widths.Length; i++)
            {
                widths[i] = reader.ReadUInt16();
            }
            return widths;
        }
    }
}
#endif
