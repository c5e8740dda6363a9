/*
 * Converts between CMYK and RGB for the color spaces. CMYK to RGB is a multilinear interpolation
 * across the sixteen corners of the CMYK unit hypercube, each corner carrying a fixed RGB value.
 * RGB to CMYK uses the complement formula with black pulled out first.
 */
using System;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Contains useful methods for PDF color space conversion.
    /// </summary>
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    public class PdfColorUtility
    {
        #region Methods

        #region Public Methods

        /// <summary>
        /// Converts CMYK color value to RGB (Red, Green, Blue) color.
        /// </summary>
        /// <param name="cmyk"></param>
        /// <param name="cmykOffset"></param>
        /// <param name="r"></param>
        /// <param name="g"></param>
        /// <param name="b"></param>
        public static void ConvertCmykToRgb(double[] cmyk, int cmykOffset, ref double r, ref double g, ref double b)
        {
            double c = cmyk[cmykOffset];
            double m = cmyk[cmykOffset + 1];
            double y = cmyk[cmykOffset + 2];
            double k = cmyk[cmykOffset + 3];

            // The complements weight the 0 side of each axis. Each corner's weight is a product of
            // one factor per axis, and the sixteen weights sum to 1.
            double c1 = 1 - c;
            double m1 = 1 - m;
            double y1 = 1 - y;
            double k1 = 1 - k;

            double weight = c1 * m1 * y1 * k1;
            // The all-zero corner is white, so with no ink the result is 1, 1, 1.
            r = g = b = weight;

            // Pure black ink: for c = m = y = 0 and k = 1, only this weight is 1, giving r =
            // 0.1373, g = 0.1216, b = 0.1255.
            weight = c1 * m1 * y1 * k;
            r += 0.1373 * weight;
            g += 0.1216 * weight;
            b += 0.1255 * weight;

            // Channels whose corner value is 0 add nothing, so those terms are left out, and the
            // corner where all four inks are 1 has no line at all.
            weight = c1 * m1 * y * k1;
            r += weight;
            g += 0.949 * weight;

            weight = c1 * m1 * y * k;
            r += 0.1098 * weight;
            g += 0.102 * weight;

            weight = c1 * m * y1 * k1;
            r += 0.9255 * weight;
            b += 0.549 * weight;

            weight = c1 * m * y1 * k;
            r += 0.1412 * weight;

            weight = c1 * m * y * k1;
            r += 0.9294 * weight;
            g += 0.1098 * weight;
            b += 0.1412 * weight;

            weight = c1 * m * y * k;
            r += 0.1333 * weight;

            weight = c * m1 * y1 * k1;
            g += 0.6784 * weight;
            b += 0.9373 * weight;

            weight = c * m1 * y1 * k;
            g += 0.0588 * weight;
            b += 0.1412 * weight;

            weight = c * m1 * y * k1;
            g += 0.651 * weight;
            b += 0.3137 * weight;

            weight = c * m1 * y * k;
            g += 0.0745 * weight;

            weight = c * m * y1 * k1;
            r += 0.1804 * weight;
            g += 0.1922 * weight;
            b += 0.5725 * weight;

            weight = c * m * y1 * k;
            b += 0.0078 * weight;

            weight = c * m * y * k1;
            r += 0.2118 * weight;
            g += 0.2119 * weight;
            b += 0.2235 * weight;
        }

        #endregion Public Methods

        #region Internal Methods

        internal static void ConvertRgbToCmyk(double r, double g, double b, out double c, out double m, out double y, out double k)
        {
            // Pure black is handled first because 1 - k would be 0 there, and the divisions below
            // would divide by zero.
            if (r == 0 && g == 0 && b == 0)
            {
                c = m = y = 0;
                k = 1;
            }
            else
            {
                // Black is the complement of the largest channel. For example, r = 1, g = 0.5, b =
                // 0 gives k = 0, c = 0, m = 0.5, y = 1, and a mid gray of 0.5 gives k = 0.5 with c
                // = m = y = 0.
                k = 1 - Math.Max(r, Math.Max(g, b));
                c = (1 - r - k) / (1 - k);
                m = (1 - g - k) / (1 - k);
                y = (1 - b - k) / (1 - k);
            }
        }

        #endregion Internal Methods

        #endregion Methods
    }
}
