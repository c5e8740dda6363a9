/*
 * Models a calibrated gray color space as a two-element COS array. Index 0 holds the name and
 * index 1 holds a parameter dictionary with the white point, black point and gamma. The property
 * accessors read and write that dictionary directly, so the object keeps no copies of these
 * values. Colors are created from a single component. Both conversions take the gray value through
 * the same chain: gamma, scaling by the white point to XYZ, a fixed matrix to linear sRGB, sRGB
 * encoding and clamping. ToDeviceComponents then reduces the result to one gray value, while
 * ConvertToRgb writes three bytes.
 */
using System;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents an device independent calibrated gray PDF color space.
    /// </summary>
    public class PdfCalGrayColorSpace : PdfColorSpace
    {
        #region Construction

        /// <summary>
        /// Wraps an existing array, which every accessor below expects to hold the parameter
        /// dictionary at index 1; unlike the public constructor, it writes no defaults into it.
        /// </summary>
        internal PdfCalGrayColorSpace(PdfCosArray cosArray) : base(cosArray)
        {
            type = PdfColorSpaceType.CalGray;
        }

        /// <summary>
        /// Creates new instance of <see cref="PdfCalGrayColorSpace"/> class.
        /// </summary>
        public PdfCalGrayColorSpace() : base(new PdfCosArray())
        {
            // Order matters: the name must land at index 0 and the dictionary at index 1, because
            // every property reads CosArray[1].
            CosArray.Add(PdfNames.CalGray);
            CosArray.Add(new PdfCosDictionary());

            // The white point must be set before any conversion, since ToDeviceComponents and
            // ConvertToRgb dereference it without a null check.
            WhitePoint = new double[] { 0.9505, 1.0000, 1.0890 };

            // Stores an explicit Gamma of 1 in the dictionary, so the gray value passes through
            // the power step unchanged until Gamma is set to something else.
            Gamma = 1;

            type = PdfColorSpaceType.CalGray;
        }

        #endregion Construction

        #region Methods

        #region Internal Methods

        /// <summary>
        /// Only components[0] is read; extra entries are ignored, and an empty array throws
        /// IndexOutOfRangeException.
        /// </summary>
        internal override PdfColor CreateColor(double[] components)
        {
            PdfCalGrayColor color = new PdfCalGrayColor(this);

            color.Gray = components[0];

            return color;
        }

        /// <summary>
        /// Produces one gray value from a CalGray value. The input is read at componentsOffset.
        /// </summary>
        internal override void ToDeviceComponents(double[] components, int componentsOffset, double[] resultComponents, int resultComponentsOffset)
        {
            // Fetched from the dictionary on every call, so a changed white point takes effect on
            // the next conversion.
            double[] wp = this.WhitePoint;

            // Scales the white point by the gray value raised to Gamma to get XYZ, then maps XYZ
            // to linear sRGB with the matrix below.
            double a = Math.Pow(components[componentsOffset], this.Gamma);
            double ca = wp[0] * a;
            double cb = wp[1] * a;
            double cc = wp[2] * a;

            double[] convertedComponents = new double[3];

            // Example: with gray 0 and a positive Gamma, a is 0, so all three channels are 0 here
            // and stay 0 through the encoding below.
            convertedComponents[0] = ca * 3.2410 - cb * 1.5374 - cc * 0.4986;
            convertedComponents[1] = -ca * 0.9692 + cb * 1.8760 - cc * 0.0416;
            convertedComponents[2] = ca * 0.0556 - cb * 0.2040 + cc * 1.0570;

            for (int i = 0; i < 3; i++)
            {
                // sRGB transfer curve: linear values up to 0.0031308 are scaled by 12.92, and
                // larger ones use the 1/2.4 power form; for example, 0.5 becomes about 0.735.
                convertedComponents[i] = convertedComponents[i] <= 0.0031308 ? 12.92 * convertedComponents[i] : 1.055 * Math.Pow(convertedComponents[i], 1 / 2.4) - 0.055;
                // Clamps to 0..1, so negative or over-range results from the matrix cannot leave
                // the unit range.
                convertedComponents[i] = convertedComponents[i] > 1 ? 1 : (convertedComponents[i] < 0 ? 0 : convertedComponents[i]);
            }

            // The weights 0.21, 0.72 and 0.07 sum to 1, so a neutral result with R = G = B = v
            // gives exactly v, and the output stays within 0..1.
            resultComponents[resultComponentsOffset] = 0.21 * convertedComponents[0] + 0.72 * convertedComponents[1] + 0.07 * convertedComponents[2];
        }

        /// <summary>
        /// Public but hidden from editor browsing; rgb must have room for three bytes starting at
        /// rgbOffset.
        /// </summary>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            // Same path as ToDeviceComponents, but it writes three bytes. The gray value is read from
            // color[colorOffset].
            double[] wp = this.WhitePoint;

            double a = Math.Pow(color[colorOffset], this.Gamma);
            double ca = wp[0] * a;
            double cb = wp[1] * a;
            double cc = wp[2] * a;

            double[] convertedColor = new double[3];

            convertedColor[0] = ca * 3.2410 - cb * 1.5374 - cc * 0.4986;
            convertedColor[1] = -ca * 0.9692 + cb * 1.8760 - cc * 0.0416;
            convertedColor[2] = ca * 0.0556 - cb * 0.2040 + cc * 1.0570;

            for (int i = 0; i < 3; i++)
            {
                convertedColor[i] = convertedColor[i] <= 0.0031308 ? 12.92 * convertedColor[i] : 1.055 * Math.Pow(convertedColor[i], 1 / 2.4) - 0.055;
                convertedColor[i] = convertedColor[i] > 1 ? 1 : (convertedColor[i] < 0 ? 0 : convertedColor[i]);
            }

            // Adding 0.5 before the byte cast rounds to the nearest value: 1.0 gives 255.5, which
            // truncates to 255, and 0.5 gives 128. The clamp above keeps the product within
            // 0..255.5, so the cast cannot wrap.
            rgb[rgbOffset] = (byte)(convertedColor[0] * 255.0 + 0.5);
            rgb[rgbOffset + 1] = (byte)(convertedColor[1] * 255.0 + 0.5);
            rgb[rgbOffset + 2] = (byte)(convertedColor[2] * 255.0 + 0.5);
        }

        #endregion Internal Methods

        #endregion Methods

        #region Properties

        #region Internal Properties

        /// <summary>
        /// Typed view of the base class's COS object; the as cast yields null if that object is not
        /// an array.
        /// </summary>
        internal PdfCosArray CosArray
        {
            get
            {
                return CosColorSpace as PdfCosArray;
            }
        }

        /// <summary>
        /// The conversion target is a one-component gray device space, matching the single value
        /// ToDeviceComponents writes.
        /// </summary>
        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                return PdfColorSpaceType.Gray;
            }
        }
        #endregion Internal Properties

        #region Public Properties

        /// <summary>
        /// Gets white-point values.
        /// </summary>
        public double[] WhitePoint
        {
            get
            {
                double[] whitePoint = null;
                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;

                PdfCosArray point = dictionary[PdfNames.WhitePoint] as PdfCosArray;
                // Returns null when the WhitePoint key is missing or its value is not an array.
                if (point != null)
                {
                    whitePoint = point.ReadArrayData();
                }

                return whitePoint;
            }
            set
            {
                // Null is rejected along with any wrong length, and it raises
                // ArgumentOutOfRangeException rather than ArgumentNullException; the white point
                // can be replaced but never removed through this setter.
                if (value == null || value.Length != 3)
                {
                    throw new ArgumentOutOfRangeException("WhitePoint", "WhitePoint array must have 3 elements.");
                }

                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;
                // Replaces any earlier white point with a new COS array built from the three
                // values.
                dictionary[PdfNames.WhitePoint] = new PdfCosArray(value);
            }
        }

        /// <summary>
        /// Gets black-point values.
        /// </summary>
        public double[] BlackPoint
        {
            get
            {
                double[] blackPoint = null;
                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;

                PdfCosArray point = dictionary[PdfNames.BlackPoint] as PdfCosArray;
                if (point != null)
                {
                    blackPoint = point.ReadArrayData();
                }

                return blackPoint;
            }
            set
            {
                // Unlike WhitePoint, null is accepted here and clears the entry; only a non-null
                // array of the wrong length throws.
                if (value != null && value.Length != 3)
                {
                    throw new ArgumentOutOfRangeException("BlackPoint", "BlackPoint array must have 3 elements.");
                }

                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;

                if (value != null)
                {
                    dictionary[PdfNames.BlackPoint] = new PdfCosArray(value);
                }
                else
                {
                    dictionary[PdfNames.BlackPoint] = null;
                }
            }
        }

        /// <summary>
        /// Gets gamma values.
        /// </summary>
        public double Gamma
        {
            get
            {
                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;
                // Reads a single number, passing 1 as the fallback value to the lookup.
                // ToDeviceComponents raises the gray value to this power, so gamma 2 turns 0.5
                // into 0.25.
                double gamma = dictionary.GetKeyValueAsNumber(PdfNames.Gamma, 1);
                return gamma;
            }
            set
            {
                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;
                // Stored as a COS number with no range check on the value.
                dictionary[PdfNames.Gamma] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets <see cref="PdfCalGrayColorSpace"/> color component count.
        /// </summary>
        public override int ColorComponentCount
        {
            get
            {
                // One component per color, matching the single value CreateColor reads.
                return 1;
            }
        }

        #endregion Public Properties

        #endregion Properties
    }
}
