/*
 * Wraps an Indexed colour-space array, which holds the base space, the highest index and a lookup
 * table. The table is kept in slot 3, either as a stream or as a string. When the base space is
 * ICC-based, it is replaced by the plain Gray, RGB or CMYK space that matches the ICC alternate
 * type. Init must run before ConvertToRgb or ToDeviceComponents. It builds two caches from the
 * table: three RGB bytes per entry, and each entry's device components scaled to 0..1. Both
 * conversions then look up a colour by its index, and they leave the output untouched when the
 * index is out of range.
 */
using System;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the Indexed colorspace in the PDF document.
    /// </summary>
    public class PdfIndexedColorSpace : PdfColorSpace
    {
        PdfColorSpace baseColorSpace; //base colorspace

        /// <summary>
        /// Null until Init runs. With an RGB or CalRGB base it is the table array itself, not a
        /// copy.
        /// </summary>
        byte[] rgbColorTable; //rgb color table (converted base colorspace values)
        /// <summary>
        /// Filled by Init. Its stride per entry is the base space's component count, or the
        /// alternate space's count when the base is DeviceN or Separation.
        /// </summary>
        double[] colorTableValues;//color table (base colorspace values, scaled to 0-1 range)

        internal PdfIndexedColorSpace(PdfCosArray cosArray) : base(cosArray)
        {
            PdfCosObject baseObject = this.CosArray.GetElement(1);
            this.baseColorSpace = PdfColorSpace.CreateFromCosColorSpace(baseObject);
            // Only the field changes here; slot 1 still holds the ICC array. Alternate types other
            // than Gray, Rgb and Cmyk keep the ICC space as the base.
            PdfIccColorSpace iccColorSpace = this.baseColorSpace as PdfIccColorSpace;
            if (iccColorSpace != null)
            {
                switch (iccColorSpace.AlternateColorSpace.Type)
                {
                    case PdfColorSpaceType.Gray: this.baseColorSpace = new PdfGrayColorSpace(); break;
                    case PdfColorSpaceType.Rgb: this.baseColorSpace = new PdfRgbColorSpace(); break;
                    case PdfColorSpaceType.Cmyk: this.baseColorSpace = new PdfCmykColorSpace(); break;
                }
            }
            this.type = PdfColorSpaceType.Indexed;
        }
        /// <summary>
        /// Initializes a new instance of the PdfIndexedColorSpace class using default values.
        /// </summary>
        /// <remarks>The default color table is white.</remarks>
        public PdfIndexedColorSpace() : base(new PdfCosArray())
        {
            // The slots are added in this order: name, base space, highest index, lookup table.
            this.CosArray.Add(PdfNames.Indexed);
            
            this.baseColorSpace = new PdfRgbColorSpace();
            this.CosArray.Add(this.baseColorSpace.CosColorSpace);
            // Highest index 0 means a single colour.
            this.CosArray.Add(new PdfCosNumber(0));

            PdfCosStream tableStream = new PdfCosStream();
            
            // One three-byte entry, which matches a single colour with an RGB base.
            tableStream.Stream = new Byte[3];
            this.CosArray.Add(tableStream);
            this.type = PdfColorSpaceType.Indexed;
        }

        internal PdfCosArray CosArray
        {
            get
            {
                return this.CosColorSpace as PdfCosArray;
            }
        }

        /// <summary>
        /// Gets or sets the base colorspace in which the colour table data is defined.
        /// </summary>
        public PdfColorSpace BaseColorSpace
        {
            get
            {
                return this.baseColorSpace;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("BaseColorSpace", "BaseColorSpace cannot be null");
                }
                this.baseColorSpace = value;
                this.CosArray[1] = this.baseColorSpace.CosColorSpace;
            }
        }

        /// <summary>
        /// Gets or sets the number of colors in the color table.
        /// </summary>
        public int ColorCount
        {
            get
            {
                // The array stores the highest index, so the count is that value plus one. For
                // example, 255 gives 256 colours, and the setter writes 255 for a count of 256.
                // Setting the count does not resize the table.
                return this.CosArray.GetElementAsInteger(2) + 1;
            }
            set
            {
                if (value <= 0)
                {
                    throw new ArgumentOutOfRangeException("ColorCount", "ColorCount cannot be less than or equal to zero.");
                }
                this.CosArray[2] = new PdfCosNumber(value - 1);
            }
        }

        /// <summary>
        /// Gets or sets the color table data.
        /// </summary>
        public byte[] ColorTable
        {
            get
            {
                byte[] table = null;
                // The stream form yields its decoded data and the string form yields its binary
                // value. Any other object in slot 3 gives null.
                PdfCosStream tableStream = this.CosArray[3] as PdfCosStream;
                if (tableStream != null)
                {
                    table = (tableStream.DecodedStream as PdfBlockStream).ToArray();
                    return table;
                }
                PdfCosString tableString = this.CosArray.GetElement(3) as PdfCosString;
                if (tableString != null)
                {
                    table = tableString.BinaryValue;
                }
                return table;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("ColorTable", "ColorTable cannot be null");
                }
                PdfCosStream tableStream = this.CosArray[3] as PdfCosStream;
                if (tableStream != null)
                {
                    // /Filter is removed so the new raw bytes are read back without being treated
                    // as encoded data.
                    tableStream[PdfNames.Filter] = null;
                    tableStream.Stream = value;
                    return;
                }
                // When slot 3 is neither a stream nor a string, nothing is written.
                PdfCosString tableString = this.CosArray[3] as PdfCosString;
                if (tableString != null)
                {
                    tableString.BinaryValue = value;
                }
            }
        }

        /// <summary>
        /// Gets the rgb color table (converted base colorspace values).
        /// </summary>
        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public byte[] RgbColorTable
        {
            get
            {
                return this.rgbColorTable;
            }
        }

        internal double[] ColorTableValues
        {
            get
            {
                return this.colorTableValues;
            }
        }

        /// <summary>
        /// Gets the number of components contained in the color space, always return 1.
        /// </summary>
        public override int ColorComponentCount
        {
            get
            {
                // The single component is the table index.
                return 1; 
            }
        }

        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                // The device type comes from the base space, because the table entries are
                // expressed in it.
                return this.baseColorSpace.DeviceType;
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public override void Init()
        {
            // Each cache is built only while it is null, so repeated calls do not rebuild it.
            if (this.rgbColorTable == null)
            {
                switch (this.baseColorSpace.Type)
                {
                    case PdfColorSpaceType.Rgb:
                    case PdfColorSpaceType.CalRgb:
                        {
                            // RGB table bytes are already RGB triples, so they are used directly.
                            this.rgbColorTable = this.ColorTable;
                            break;
                        }
                    case PdfColorSpaceType.Gray:
                    case PdfColorSpaceType.CalGray:
                        {
                            byte[] grayTable = this.ColorTable;
                            // Each gray byte is repeated into R, G and B. For example, the table
                            // 64, 200 becomes 64, 64, 64, 200, 200, 200.
                            this.rgbColorTable = new byte[3 * grayTable.Length];
                            for (int i = 0; i < grayTable.Length; i++)
                            {
                                this.rgbColorTable[3 * i] = grayTable[i];
                                this.rgbColorTable[3 * i + 1] = grayTable[i];
                                this.rgbColorTable[3 * i + 2] = grayTable[i];
                            }
                            break;
                        }
                    default:
                        {
                            // For other bases, each entry's bytes are scaled to 0..1 and converted
                            // by the base space into its three-byte slot. For a CMYK base, entry 2
                            // reads bytes 8 to 11 and writes rgbColorTable[6..8].
                            int colorCount = this.ColorCount;
                            this.rgbColorTable = new byte[3 * colorCount];
                            byte[] colorTable = this.ColorTable;
                            int componentCount = this.baseColorSpace.ColorComponentCount;
                            double[] color = new double[componentCount];
                            for (int i = 0; i < colorCount; i++)
                            {
                                for (int j = 0; j < componentCount; j++)
                                {
                                    // Reads past the end of a short table yield 0 instead of
                                    // throwing.
                                    color[j] = ReadTableComponent(colorTable, i * componentCount + j);
                                }
                                this.baseColorSpace.ConvertToRgb(color, 0, this.rgbColorTable, i * 3);
                            }
                            break;
                        }
                }
            }

            if (this.colorTableValues == null)
            {
                switch (this.baseColorSpace.Type)
                {
                    case PdfColorSpaceType.Rgb:
                    case PdfColorSpaceType.CalRgb:
                        {
                            this.rgbColorTable = this.ColorTable;
                            // There is one value per table byte, scaled so that 255 becomes 1.0,
                            // giving a stride of three.
                            this.colorTableValues = new double[this.rgbColorTable.Length];
                            for (int i = 0; i < this.rgbColorTable.Length; i++)
                            {
                                this.colorTableValues[i] = this.rgbColorTable[i] / 255.0;
                            }
                            break;
                        }
                    case PdfColorSpaceType.Gray:
                    case PdfColorSpaceType.CalGray:
                        {
                            byte[] grayTable = this.ColorTable;
                            // A gray base gives one value per entry.
                            this.colorTableValues = new double[grayTable.Length];
                            for (int i = 0; i < grayTable.Length; i++)
                            {
                                this.colorTableValues[i] = grayTable[i] / 255.0;
                            }
                            break;
                        }
                    case PdfColorSpaceType.DeviceN:
                        {
                            int colorCount = this.ColorCount;
                            byte[] colorTable = this.ColorTable;
                            // The stride is the alternate's component count because the DeviceN
                            // space's ToDeviceComponents writes alternate components. For example,
                            // with two colorants over CMYK, entry i reads bytes 2i and 2i+1 and
                            // fills four values starting at 4i.
                            int alternateComponentCount = (this.baseColorSpace as PdfDeviceNColorSpace).AlternateColorSpace.ColorComponentCount;
                            int componentCount = this.baseColorSpace.ColorComponentCount;
                            double[] color = new double[componentCount];
                            this.colorTableValues = new double[alternateComponentCount * colorCount];
                            for (int i = 0; i < colorCount; i++)
                            {
                                for (int j = 0; j < componentCount; j++)
                                {
                                    color[j] = ReadTableComponent(colorTable, i * componentCount + j);
                                }
                                this.baseColorSpace.ToDeviceComponents(color, 0, this.colorTableValues, i * alternateComponentCount);
                            }
                            break;
                        }
                    default:
                        {
                            int colorCount = this.ColorCount;
                            byte[] colorTable = this.ColorTable;
                            int componentCount = this.baseColorSpace.ColorComponentCount;
                            double[] color = new double[componentCount];
                            // The target stride equals the base count unless the base is a
                            // Separation space, which writes its alternate's components.
                            int targetComponentCount = componentCount;
                            PdfSeparationColorSpace separationColorSpace = this.baseColorSpace as PdfSeparationColorSpace;
                            if (separationColorSpace != null)
                            {
                                targetComponentCount = separationColorSpace.AlternateColorSpace.ColorComponentCount;
                            }
                            this.colorTableValues = new double[targetComponentCount * colorCount];
                            for (int i = 0; i < colorCount; i++)
                            {
                                for (int j = 0; j < componentCount; j++)
                                {
                                    color[j] = ReadTableComponent(colorTable, i * componentCount + j);
                                }
                                // Entries are written at i times the target component count.
                                this.baseColorSpace.ToDeviceComponents(color, 0, this.colorTableValues, i * targetComponentCount);
                            }
                            break;
                        }
                }
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            // The cast truncates toward zero, so index 2.7 becomes 2 and table offset 6. The bound
            // keeps offset + 2 inside the table; otherwise rgb is left unchanged.
            int tableOffset = 3 * (int)((double)color[colorOffset]);
            if (tableOffset >= 0 && tableOffset < this.rgbColorTable.Length - 2)
            {
                rgb[rgbOffset] = this.rgbColorTable[tableOffset];
                rgb[rgbOffset + 1] = this.rgbColorTable[tableOffset + 1];
                rgb[rgbOffset + 2] = this.rgbColorTable[tableOffset + 2];
            }
        }

        internal override void ToDeviceComponents(double[] components, int offset, double[] target, int targetOffset)
        {
            int index = (int)((double)components[offset]);
            // This stride choice has to match the one Init used when it filled colorTableValues.
            int componentCount = this.baseColorSpace.ColorComponentCount;
            PdfDeviceNColorSpace deviceNColorSpace = this.baseColorSpace as PdfDeviceNColorSpace;
            PdfSeparationColorSpace separationColorSpace = this.baseColorSpace as PdfSeparationColorSpace;
            if (deviceNColorSpace != null)
            {
                componentCount = deviceNColorSpace.AlternateColorSpace.ColorComponentCount;
            }
            else if (separationColorSpace != null)
            {
                componentCount = separationColorSpace.AlternateColorSpace.ColorComponentCount;
            }
            // The product is computed as a long so a huge index cannot overflow. For example, with
            // four components and eight values, index 1 passes (4 + 4 = 8) and index 2 returns
            // early (12 > 8), leaving target unchanged.
            if (index < 0 || (long)componentCount * index + componentCount > this.colorTableValues.Length)
            {
                return;
            }
            for (int i = 0; i < componentCount; i++)
            {
                target[targetOffset + i] = this.colorTableValues[componentCount * index + i];
            }
        }

        private static double ReadTableComponent(byte[] table, int index)
        {
            // Indexes outside the table give 0.
            return index >= 0 && index < table.Length ? table[index] / 255.0 : 0;
        }

        internal override PdfColor CreateColor(double[] components)
        {
            PdfIndexedColor color = new PdfIndexedColor(this);
            // The index is truncated, and the ColorIndex setter throws for values outside 0 to
            // ColorCount - 1.
            color.ColorIndex = (int)components[0];
            return color;
        }
    }
}
