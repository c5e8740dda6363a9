/*
 * Describes the device RGB color space, whose three components are doubles from 0 to 1 that map
 * directly to bytes from 0 to 255. It converts those doubles to bytes, passes them through
 * unchanged as device components, and builds PdfRgbColor objects from them.
 */
using System.ComponentModel;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    public class PdfRgbColorSpace : PdfColorSpace
    {
        public PdfRgbColorSpace() : base(PdfNames.DeviceRGB)
        {
            type = PdfColorSpaceType.Rgb;
        }

        public override bool Equals(object obj)
        {
            // Any two PdfRgbColorSpace instances are equal, because the class holds no settings of
            // its own.
            return (obj as PdfRgbColorSpace) != null;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        internal override string Name
        {
            get
            {
                return "/DeviceRGB";
            }
        }

        public override int ColorComponentCount
        {
            get
            {
                return 3;
            }
        }

        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                return PdfColorSpaceType.Rgb;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            // Scales each component to 0..255 and adds 0.5, so the byte cast rounds to the nearest
            // value. For example, 0.392 × 255 + 0.5 = 100.46 becomes 100, and 1.0 gives 255.5,
            // which is cut to 255.
            rgb[rgbOffset] = (byte)(color[colorOffset] * 255 + 0.5);
            rgb[rgbOffset + 1] = (byte)(color[colorOffset + 1] * 255 + 0.5);
            rgb[rgbOffset + 2] = (byte)(color[colorOffset + 2] * 255 + 0.5);
        }

        internal override void ToDeviceComponents(double[] source, int sourceOffset, double[] destination, int destinationOffset)
        {
            destination[destinationOffset] = source[sourceOffset];
            destination[destinationOffset + 1] = source[sourceOffset + 1];
            destination[destinationOffset + 2] = source[sourceOffset + 2];
        }

        internal override PdfColor CreateColor(double[] values)
        {
            // Only a three-element array is used; null or any other length yields black from the
            // parameterless constructor. A component of 0.5 becomes 128 by the same rounding.
            PdfColor color = values != null && values.Length == 3 ? new PdfRgbColor((byte)(255 * values[0] + 0.5), (byte)(255 * values[1] + 0.5), (byte)(255 * values[2] + 0.5)) : new PdfRgbColor();

            return color;
        }
    }
}
