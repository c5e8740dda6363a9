/*
 * Models a calibrated RGB color space stored as a COS array, with a name at index 0 and a
 * parameter dictionary at index 1. The dictionary holds the white point, black point, per-channel
 * gamma and a 3×3 matrix. Colors are built from three components. Both conversions run the same
 * pipeline: each component is quantized to 0..255, raised to its gamma and quantized again; the
 * matrix mixes the channels; a fixed matrix maps to linear sRGB; and the sRGB curve plus a clamp
 * finish. ToDeviceComponents leaves doubles in the result array, while ConvertToRgb goes on to
 * bytes; a missing gamma or matrix falls back to ones or the identity.
 */
using System;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a device-independent calibrated RGB (red green blue) PDF color space.
    /// </summary>
    public class PdfCalRgbColorSpace : PdfColorSpace
    {
        #region Internal Fields

        /// <summary>
        /// Scratch array for the three components being converted. Both conversion methods
        /// overwrite its first three slots on every call, so the caller's input array is never
        /// modified.
        /// </summary>
        private double[] buf;

        #endregion Internal Fields

        #region Construction

        /// <summary>
        /// Wraps an existing array without writing defaults; buf is allocated here as well because
        /// both conversion paths copy into it.
        /// </summary>
        internal PdfCalRgbColorSpace(PdfCosArray cosArray) : base(cosArray)
        {
            type = PdfColorSpaceType.CalRgb;
            buf = new double[32];
        }

        /// <summary>
        /// Creates new instance of <see cref="PdfCalRgbColorSpace"/> class.
        /// </summary>
        public PdfCalRgbColorSpace() : base(new PdfCosArray())
        {
            // The name goes to index 0 and the dictionary to index 1, the position every property
            // reads.
            CosArray.Add(PdfNames.CalRGB);
            CosArray.Add(new PdfCosDictionary());

            // Only the white point gets a default. Gamma and Matrix stay absent, so conversions
            // use exponents of 1 and the identity matrix.
            WhitePoint = new double[] { 0.9505, 1.0000, 1.0890 };

            type = PdfColorSpaceType.CalRgb;
            buf = new double[32];
        }

        #endregion Construction

        #region Methods

        #region Internal Methods

        /// <summary>
        /// Reads components[0] through [2], so at least three entries are needed; the new color is
        /// tied to this space.
        /// </summary>
        internal override PdfColor CreateColor(double[] components)
        {
            PdfCalRgbColor color = new PdfCalRgbColor(this);

            color.Red = components[0];
            color.Green = components[1];
            color.Blue = components[2];

            return color;
        }

        internal override void ToDeviceComponents(double[] components, int componentsOffset, double[] resultComponents, int resultComponentsOffset)
        {
            // A missing Gamma entry means exponent 1 for all three channels.
            double[] g = this.Gamma;
            if (g == null)
            {
                g = new double[] { 1, 1, 1 };
            }

            // Copies exactly three values starting at componentsOffset into the scratch array.
            Array.Copy(components, componentsOffset, buf, 0, 3);

            for (int i = 0; i < 3; i++)
            {
                // Quantizes to an integer step in 0..255 before the gamma is applied: 0.5 gives
                // (int)128.0, which is 128.
                buf[i] = (int)(255 * buf[i] + 0.5);
                // Applies the channel's gamma on the 0..1 scale and rounds to a step again: with
                // gamma 2.2, 128/255 ≈ 0.502 becomes about 0.2195, and 255 times that plus 0.5
                // truncates to 56.
                buf[i] = (int)(255 * Math.Pow(buf[i] / 255.0, g[i]) + 0.5);
                // Returns the value to 0..1, so the step 56 ends as about 0.2196.
                buf[i] = buf[i] / 255.0;
            }

            // The nine entries are read as three triples, one per input component. An absent
            // matrix is replaced by the identity, so the components pass through unchanged.
            double[] m = this.Matrix;
            if (m == null)
            {
                m = new double[] { 1, 0, 0, 0, 1, 0, 0, 0, 1 };
            }

            // Each output sums one term per component: m[0], m[3] and m[6] are the first-output
            // terms of the three components, and the next two lines use the second and third
            // entries of each triple.
            double ca = m[0] * buf[0] + m[3] * buf[1] + m[6] * buf[2];
            double cb = m[1] * buf[0] + m[4] * buf[1] + m[7] * buf[2];
            double cc = m[2] * buf[0] + m[5] * buf[1] + m[8] * buf[2];

            // Writes linear sRGB straight into the caller's array, which needs three slots from
            // resultComponentsOffset.
            resultComponents[resultComponentsOffset] = ca * 3.240479 - cb * 1.53715 - cc * 0.498535;
            resultComponents[resultComponentsOffset + 1] = -ca * 0.969256 + cb * 1.875992 + cc * 0.041556;
            resultComponents[resultComponentsOffset + 2] = ca * 0.055648 - cb * 0.204043 + cc * 1.057311;

            for (int i = 0; i < 3; i++)
            {
                // Encodes each value in place with the sRGB curve (12.92 times the value up to
                // 0.0031308, otherwise the 1/2.4 power form); the next line clamps it to 0..1.
                resultComponents[resultComponentsOffset + i] = resultComponents[resultComponentsOffset + i] <= 0.0031308 ? 12.92 * resultComponents[resultComponentsOffset + i] : 1.055 * Math.Pow(resultComponents[resultComponentsOffset + i], 1 / 2.4) - 0.055;
                resultComponents[resultComponentsOffset + i] = resultComponents[resultComponentsOffset + i] > 1 ? 1 : (resultComponents[resultComponentsOffset + i] < 0 ? 0 : resultComponents[resultComponentsOffset + i]);
            }
        }

        /// <summary>
        /// Public but hidden from editor browsing; rgb needs three slots starting at rgbOffset.
        /// </summary>
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            // Mirrors ToDeviceComponents and ends with a rounded 0..255 byte per channel. Because it uses
            // the shared buf, it is subject to the same concurrency limit.
            double[] g = this.Gamma;
            if (g == null)
            {
                g = new double[] { 1, 1, 1 };
            }

            Array.Copy(color, colorOffset, buf, 0, 3);

            for (int i = 0; i < 3; i++)
            {
                buf[i] = (int)(255 * buf[i] + 0.5);
                buf[i] = (int)(255 * Math.Pow(buf[i] / 255.0, g[i]) + 0.5);
                buf[i] = buf[i] / 255.0;
            }

            double[] m = this.Matrix;
            if (m == null)
            {
                m = new double[] { 1, 0, 0, 0, 1, 0, 0, 0, 1 };
            }

            double ca = m[0] * buf[0] + m[3] * buf[1] + m[6] * buf[2];
            double cb = m[1] * buf[0] + m[4] * buf[1] + m[7] * buf[2];
            double cc = m[2] * buf[0] + m[5] * buf[1] + m[8] * buf[2];

            // Unlike in ToDeviceComponents, the linear values go into a local array, because the
            // output here is bytes.
            double[] convertedColor = new double[3];

            convertedColor[0] = ca * 3.240479 - cb * 1.53715 - cc * 0.498535;
            convertedColor[1] = -ca * 0.969256 + cb * 1.875992 + cc * 0.041556;
            convertedColor[2] = ca * 0.055648 - cb * 0.204043 + cc * 1.057311;

            for (int i = 0; i < 3; i++)
            {
                convertedColor[i] = convertedColor[i] <= 0.0031308 ? 12.92 * convertedColor[i] : 1.055 * Math.Pow(convertedColor[i], 1 / 2.4) - 0.055;
                convertedColor[i] = convertedColor[i] > 1 ? 1 : (convertedColor[i] < 0 ? 0 : convertedColor[i]);
            }

            // Rounds each clamped 0..1 value to the nearest byte: 0.2196 gives 56.5, which
            // truncates to 56.
            rgb[rgbOffset] = (byte)(convertedColor[0] * 255.0 + 0.5);
            rgb[rgbOffset + 1] = (byte)(convertedColor[1] * 255.0 + 0.5);
            rgb[rgbOffset + 2] = (byte)(convertedColor[2] * 255.0 + 0.5);
        }

        #endregion Internal Methods

        #endregion Methods

        #region Properties

        #region Internal Properties

        internal PdfCosArray CosArray
        {
            get
            {
                return CosColorSpace as PdfCosArray;
            }
        }

        /// <summary>
        /// The target device space has three components, matching the three values
        /// ToDeviceComponents writes.
        /// </summary>
        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                return PdfColorSpaceType.Rgb;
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
                // Null when the key is absent or its value is not an array.
                if (point != null)
                {
                    whitePoint = point.ReadArrayData();
                }

                return whitePoint;
            }
            set
            {
                // Null is rejected as well as a wrong length, so the white point can be replaced
                // but not removed.
                if (value == null || value.Length != 3)
                {
                    throw new ArgumentOutOfRangeException("WhitePoint", "WhitePoint array must have 3 elements.");
                }

                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;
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
                // Null is accepted and clears the entry; a non-null array must have exactly three
                // values.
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
        public double[] Gamma
        {
            get
            {
                double[] gamma = null;
                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;

                // Read as an array of three per-channel exponents, unlike the single number used
                // by the gray space.
                PdfCosArray value = dictionary[PdfNames.Gamma] as PdfCosArray;
                if (value != null)
                {
                    gamma = value.ReadArrayData();
                }

                return gamma;
            }
            set
            {
                // Null clears the entry, which makes both conversions fall back to exponents of 1,
                // 1, 1.
                if (value != null && value.Length != 3)
                {
                    throw new ArgumentOutOfRangeException("Gamma", "Gamma array must have 3 elements.");
                }

                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;

                if (value != null)
                {
                    dictionary[PdfNames.Gamma] = new PdfCosArray(value);
                }
                else
                {
                    dictionary[PdfNames.Gamma] = null;
                }
            }
        }

        /// <summary>
        /// Gets matrix values.
        /// </summary>
        public double[] Matrix
        {
            get
            {
                double[] matrix = null;
                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;

                PdfCosArray value = dictionary[PdfNames.Matrix] as PdfCosArray;

                if (value != null)
                {
                    matrix = value.ReadArrayData();
                }

                return matrix;
            }
            set
            {
                // Exactly nine values are required, read as three triples by the conversions; null
                // clears the entry, and conversions then use the identity.
                if (value != null && value.Length != 9)
                {
                    throw new ArgumentOutOfRangeException("Matrix", "Matrix array must have 9 elements.");
                }

                PdfCosDictionary dictionary = CosArray[1] as PdfCosDictionary;

                if (value != null)
                {
                    dictionary[PdfNames.Matrix] = new PdfCosArray(value);
                }
                else
                {
                    dictionary[PdfNames.Matrix] = null;
                }
            }
        }

        /// <summary>
        /// Gets <see cref="PdfCalRgbColorSpace"/> color component count.
        /// </summary>
        public override int ColorComponentCount
        {
            get
            {
                // Three components per color: red, green and blue, in that order.
                return 3;
            }
        }

        #endregion Public Properties

        #endregion Properties
    }
}
