/*
 * Represents the fixed DeviceCMYK space. It is built from a name rather than a parameter array, so
 * it carries no settings of its own. Colors come straight from four components, and
 * ToDeviceComponents copies them unchanged because the device type is CMYK itself. ConvertToRgb
 * hands the four values to PdfColorUtility for an interpolated RGB result and rounds it to bytes.
 */
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Encapsulate PDF DeviceCMYK color space.
    /// </summary>
    public class PdfCmykColorSpace : PdfColorSpace
    {
        #region Construction

        /// <summary>
        /// Encapsulate PDF DeviceCMYK color space.
        /// </summary>
        public PdfCmykColorSpace() : base(PdfNames.DeviceCMYK)
        {
            type = PdfColorSpaceType.Cmyk;
        }

        #endregion Construction

        #region Methods

        #region Public Methods

        /// <summary>
        /// Determines whether this instance is equal to a specified object, otherwise returns false.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals(object obj)
        {
            // Any two instances compare equal, since no parameters distinguish them; only the type
            // test decides, so subclass instances also match.
            if (obj as PdfCmykColorSpace == null)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns hash code for this instance.
        /// </summary>
        /// <returns></returns>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        #endregion Public Methods

        #region Internal Methods

        internal override PdfColor CreateColor(double[] components)
        {
            // The four-value constructor assigns the fields directly, bypassing the 0..1 checks in
            // the C, M, Y and K setters.
            PdfCmykColor color = new PdfCmykColor(components[0], components[1], components[2], components[3]);

            return color;
        }

        /// <summary>
        /// The source and device spaces are the same, so the four values are copied as they are,
        /// with no clamping.
        /// </summary>
        internal override void ToDeviceComponents(double[] components, int componentsOffset, double[] resultComponents, int resultComponentsOffset)
        {
            resultComponents[resultComponentsOffset] = components[componentsOffset];
            resultComponents[resultComponentsOffset + 1] = components[componentsOffset + 1];
            resultComponents[resultComponentsOffset + 2] = components[componentsOffset + 2];
            resultComponents[resultComponentsOffset + 3] = components[componentsOffset + 3];
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            double r = 0, g = 0, b = 0;

            // For inputs within 0..1, the results also stay within 0..1, because the interpolation
            // weights are non-negative and sum to 1.
            PdfColorUtility.ConvertCmykToRgb(color, colorOffset, ref r, ref g, ref b);

            // Rounds to the nearest byte by adding 0.5 before truncating.
            rgb[rgbOffset] = (byte)(r * 255 + 0.5);
            rgb[rgbOffset + 1] = (byte)(g * 255 + 0.5);
            rgb[rgbOffset + 2] = (byte)(b * 255 + 0.5);
        }

        #endregion Internal Methods

        #endregion Methods

        #region Properties

        #region Internal Properties

        internal override string Name
        {
            get
            {
                // Includes the leading slash of PDF name syntax.
                return "/DeviceCMYK";
            }
        }

        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                return PdfColorSpaceType.Cmyk;
            }
        }
        #endregion Internal Properties

        #region Public Properties

        /// <summary>
        /// Gets DeviceCMYK color component count.
        /// </summary>
        public override int ColorComponentCount
        {
            get
            {
                return 4;
            }
        }
        #endregion Public Properties

        #endregion Properties
    }
}
