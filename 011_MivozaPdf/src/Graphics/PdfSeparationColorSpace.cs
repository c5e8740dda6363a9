/*
 * Models a separation color space, which paints a single tint and is kept as a four-element array.
 * The array holds the name Separation, a colorant name, an alternate color space and a tint
 * transform function. An instance can be built from an existing array or from scratch, and its
 * properties read and write those array slots directly. To draw or convert a color, the tint is
 * passed through the tint function, and the result is handed to the alternate color space. RGB
 * results are remembered per tint value.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.PdfFunctions;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    public class PdfSeparationColorSpace : PdfColorSpace
    {
        private PdfFunction tintFunction;
        private PdfColorSpace alternateColorSpace;
        /// <summary>
        /// Maps a tint value to the three RGB bytes that ConvertToRgb computed for it. Keys are
        /// exact doubles, so only an identical tint finds an entry.
        /// </summary>
        private Dictionary<double, byte[]> rgbCache;

        /// <summary>
        /// Creates new instance of <seealso cref="PdfSeparationColorSpace"/> class.
        /// </summary>
        /// <param name="separationArray"><see cref="PdfCosArray"/> object that represents <see cref="PdfSeparationColorSpace"/> object.</param>
        internal PdfSeparationColorSpace(PdfCosArray separationArray) : base(separationArray)
        {
            // Slot 2 holds the alternate color space and slot 3 the tint transform. tintFunction
            // is set only when slot 3 is a dictionary.
            PdfCosObject baseColorSpace = CosArray.GetElement(2);
            alternateColorSpace = CreateFromCosColorSpace(baseColorSpace);
            PdfCosDictionary tintTransform = CosArray[3] as PdfCosDictionary;
            if (tintTransform != null)
            	tintFunction = PdfFunction.CreateFromCosFunction(tintTransform);
            
            // Stroke and fill colors in this space are written with the SCN and scn operators.
            type = PdfColorSpaceType.Separation;
            strokeOperator = "SCN";
            fillOperator = "scn";
            rgbCache = new Dictionary<double, byte[]>();
        }

        public PdfSeparationColorSpace() : base(new PdfCosArray())
        {

            // The order of these Add calls fixes the slots the other members rely on: 0 is
            // Separation, 1 the colorant, 2 the alternate space and 3 the tint function.
            CosArray.Add(PdfNames.Separation);
            CosArray.Add(PdfNames.All);
            alternateColorSpace = new PdfCmykColorSpace();
            CosArray.Add(alternateColorSpace.CosColorSpace);
            // The default transform maps one input in 0..1 to four outputs in 0..1. The program
            // {dup dup dup} copies the tint three times, so tint t becomes CMYK (t, t, t, t) for
            // the default CMYK alternate. For t = 0.4, cyan, magenta, yellow and black are all
            // 0.4.
            tintFunction = new PdfPostScriptFunction() { Domain = new double[] { 0, 1 }, Range = new double[] { 0, 1, 0, 1, 0, 1, 0, 1 } };
            (tintFunction as PdfPostScriptFunction).PostScript = PdfDocEncoding.Instance.GetBytes("{dup dup dup}");
            CosArray.Add(tintFunction.FunctionDictionary);
            type = PdfColorSpaceType.Separation;
            strokeOperator = "SCN";
            fillOperator = "scn";
            rgbCache = new Dictionary<double, byte[]>();
        }

        internal PdfCosArray CosArray
        {
            get
            {
                // Returns null if the underlying color space object is not an array.
                return CosColorSpace as PdfCosArray;
            }
        }

        /// <summary>
        /// Gets or sets a <seealso cref="PdfFunction"/> object that converts tint value to an alternate color space.
        /// </summary>
        /// <exception cref="ArgumentNullException">Thrown if value is null.</exception>
        public PdfFunction TintTransform
        {
            get
            {
                return tintFunction;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("TintTransform", "TintTransform cannot be null");
                }

                // The field and slot 3 are updated together, so the function used for conversion
                // matches the one written to the array.
                tintFunction = value;
                CosArray[3] = tintFunction.FunctionDictionary;
            }
        }

        /// <summary>
        /// Gets or sets colorant name of the color space.
        /// </summary>
        /// <exception cref="ArgumentNullException">Thrown if value is null or empty.</exception>
        public string Colorant
        {
            get
            {
                // The setter stores the name with a leading slash, so dropping the first character
                // removes that slash before the name is unescaped.
                string colorant = CosArray.GetElementAsString(1).Substring(1);
                return PdfSyntax.UnescapeName(colorant);
            }
            set
            {
                if (value == null || value.Length == 0)
                {
                    throw new ArgumentNullException("Colorant", "Colorant cannot be null or empty.");
                }

                // Escapes the text and adds the leading slash, the reverse of what the getter
                // does.
                CosArray[1] = new PdfCosName("/" + PdfSyntax.EscapeName(value));
            }
        }

        /// <summary>
        /// Gets or sets a <seealso cref="PdfColorSpace"/> object that represents alternate color space.
        /// </summary>
        /// <exception cref="ArgumentNullException">Thrown if value is null.</exception>
        public PdfColorSpace AlternateColorSpace
        {
            get
            {
                return alternateColorSpace;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("AlternateColorSpace", "AlternateColorSpace cannot be null");
                }

                alternateColorSpace = value;
                // Updating the field and slot 2 together keeps the conversion path and the written
                // array in step.
                CosArray[2] = alternateColorSpace.CosColorSpace;
            }
        }

        /// <summary>
        /// Gets number of color components for <see cref="PdfSeparationColorSpace"/> object.
        /// </summary>
        public override int ColorComponentCount
        {
            get
            {
                return 1;
            }
        }

        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                // Reports the device type of the alternate space, because every tint is painted
                // through it.
                return alternateColorSpace.DeviceType;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            //cache rgb values for color this will increase performance
            if (rgbCache.ContainsKey(color[colorOffset]))
            {
                // On a hit, the three stored bytes are copied into rgb, and both the tint function
                // and the alternate conversion are skipped.
                byte[] cachecRgb = rgbCache[color[colorOffset]];
                rgb[rgbOffset] = cachecRgb[0];
                rgb[rgbOffset + 1] = cachecRgb[1];
                rgb[rgbOffset + 2] = cachecRgb[2];
                return;
            }

            byte[] transformedRgb = new byte[3];
            double[] transformedResult = tintFunction.Calculate(new double[] { color[colorOffset] });
            // The alternate space writes straight into the caller's array. The three bytes are
            // then copied into a new array, so the cache entry does not share the caller's buffer.
            alternateColorSpace.ConvertToRgb(transformedResult, 0, rgb, rgbOffset);
            transformedRgb[0] = rgb[rgbOffset];
            transformedRgb[1] = rgb[rgbOffset + 1];
            transformedRgb[2] = rgb[rgbOffset + 2];
            rgbCache[color[colorOffset]] = transformedRgb;
        }

        internal override void ToDeviceComponents(double[] source, int sourceOffset, double[] destination, int destinationOffset)
        {
            // The tint is first turned into alternate-space components. The alternate space then
            // writes its own device components at destinationOffset, and how many it writes
            // depends on that space.
            double[] alternateValues = tintFunction.Calculate(new double[] { source[sourceOffset] });
            alternateColorSpace.ToDeviceComponents(alternateValues, 0, destination, destinationOffset);
        }

        internal override PdfColor CreateColor(double[] values)
        {
            PdfSeparationColor color = new PdfSeparationColor(this);
            // Only the first value is used, because this space has a single component.
            color.Tint = values[0];
            return color;
        }
    }
}
