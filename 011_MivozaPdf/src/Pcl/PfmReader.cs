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

        internal Type1FontMetrics DisableActivator(Stream stream)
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

            result.DisposeLine = fontName;
            result.CloneXmlFile = (((header.pitchAndFamily & 1) != 1) && (header.averageWidth != header.maxWidth)) ? false : true;
            result.DisableConfig = header.ascent;
            result.PublishProcess = metrics.capHeight;
            result.ListImage = metrics.lowerCaseDescent;
            result.DisposeActivator = new double[4] { (result.CloneXmlFile ? -20 : -100), -(metrics.lowerCaseDescent + 5), header.maxWidth + 10, header.ascent + 5 };
            result.PrintConnection = metrics.slant / 10f;
            result.UpdateTreeNode = 80;
            result.OrderCommand = metrics.xHeight;
            result.JoinSymbol = header.firstChar;
            result.ListConnection = header.lastChar;
            double
                spaceWidth = 0d;
            for (int code = header.firstChar; code <= header.lastChar; code++)
            {
                result.ClearResource[code] = widths[code - header.firstChar];
                if (code == 32)
                    spaceWidth = widths[code - header.firstChar];
            }
            result.ProcessStub = spaceWidth;
            return result;
        }


        private PfmHeader ReadHeader(EndianReader reader)
        {
            PfmHeader
                header = new PfmHeader();
            header.version = reader.DisconnectEditor();
            header.size = reader.ExitDrive();
            header.copyright = reader.ListAspect(60);
            header.type = reader.DisconnectEditor();
            header.points = reader.DisconnectEditor();
            header.verticalResolution = reader.DisconnectEditor();
            header.horizontalResolution = reader.DisconnectEditor();
            header.ascent = reader.DisconnectEditor();
            header.internalLeading = reader.DisconnectEditor();
            header.externalLeading = reader.DisconnectEditor();
            header.italic = (byte)reader.DisconnectDockingPane();
            header.underline = (byte)reader.DisconnectDockingPane();
            header.strikeOut = (byte)reader.DisconnectDockingPane();
            header.weight = reader.DisconnectEditor();
            header.charSet = (byte)reader.DisconnectDockingPane();
            header.pixelWidth = reader.DisconnectEditor();
            header.pixelHeight = reader.DisconnectEditor();
            header.pitchAndFamily = (byte)reader.DisconnectDockingPane();
            header.averageWidth = reader.DisconnectEditor();
            header.maxWidth = reader.DisconnectEditor();
            header.firstChar = (byte)reader.DisconnectDockingPane();
            header.lastChar = (byte)reader.DisconnectDockingPane();
            header.defaultChar = (byte)reader.DisconnectDockingPane();
            header.breakChar = (byte)reader.DisconnectDockingPane();
            header.widthBytes = reader.DisconnectEditor();
            header.device = reader.ExitDrive();
            header.face = reader.ExitDrive();
            header.bitsPointer = reader.ExitDrive();
            header.bitsOffset = reader.ExitDrive();
            header.sizeFields = reader.DisconnectEditor();
            header.extMetricsOffset = reader.ExitDrive();
            header.extentTable = reader.ExitDrive();
            header.originTable = reader.ExitDrive();
            header.pairKernTable = reader.ExitDrive();
            header.trackKernTable = reader.ExitDrive();
            header.driverInfo = reader.ExitDrive();
            return header;
        }
        private PfmExtendedTextMetrics ReadExtendedTextMetrics(EndianReader reader, long offset)
        {
            reader.CleanWindow.Seek(offset, SeekOrigin.Begin);
            PfmExtendedTextMetrics
                metrics = new PfmExtendedTextMetrics();
            metrics.size = reader.DisconnectEditor();
            metrics.scaleData = reader.ListAspect(12);
            metrics.capHeight = reader.DisconnectEditor();
            metrics.xHeight = reader.DisconnectEditor();
            metrics.lowerCaseAscent = reader.DisconnectEditor();
            metrics.lowerCaseDescent = reader.DisconnectEditor();
            metrics.slant = reader.BuildNode();
            metrics.superScript = reader.BuildNode();
            metrics.subScript = reader.BuildNode();
            metrics.superScriptSize = reader.BuildNode();
            metrics.subScriptSize = reader.BuildNode();
            metrics.underlineOffset = reader.BuildNode();
            metrics.underlineWidth = reader.BuildNode();
            return metrics;
        }

        private string ReadName(EndianReader reader, long offset)
        {
            reader.CleanWindow.Seek(offset, SeekOrigin.Begin);

            byte[] buffer;
            buffer = reader.ListAspect(256);

            int length = 0;
            for (; length < 256; length++)
            {
                if (buffer[length] == 0)
                    break;
            }

            string
                name = PdfDocEncoding.ToggleImage.OrderContext(buffer, 0, length);
            return name;
        }
        private int[] ReadWidths(EndianReader reader, long offset, byte firstChar, byte lastChar)
        {
            int[] widths = new int[lastChar - firstChar + 1];
            reader.CleanWindow.Seek(offset, SeekOrigin.Begin);

            for (int i = 0; i < widths.Length; i++)
            {
                widths[i] = reader.DisconnectEditor();
            }
            return widths;
        }
    }
}
#endif
