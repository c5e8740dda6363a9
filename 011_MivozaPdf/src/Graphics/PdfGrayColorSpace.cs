using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the DeviceGray colorspace in the PDF document.
    /// </summary>
    public class PdfGrayColorSpace : PdfColorSpace
    {
        #region Constructors - Public

        /// <summary>
        /// Initializes a new instance of the PdfGrayColorSpace class.
        /// </summary>
        public PdfGrayColorSpace()
            : base(PdfNames.DeviceGray)
        {
            this.type = PdfColorSpaceType.Gray;
        }

        #endregion // Constructors

        #region Methods - Public

        /// <summary>
        /// This method determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">The object to compare with the current object.</param>
        public override bool Equals(object obj)
        {
            // All gray colour spaces are equal because the space has no parameters.
            return !(obj as PdfGrayColorSpace == null);
        }

        /// <summary>
        /// Gets the hash-code value.
        /// </summary>
        public override int GetHashCode()
        {
            // The base hash is kept; it only stays consistent with Equals if the base hash is the
            // same for every gray space.
            return base.GetHashCode();
        }

        #endregion // Methods - Public

        internal override string Name
        {
            get
            {
                return "/DeviceGray";
            }
        }
        /// <summary>
        /// Gets the number of components contained in the DeviceGray colorspace, always return 1.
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
                return PdfColorSpaceType.Gray;
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            // The gray level is scaled to 0-255 and rounded, so 0.5 gives 128, and the value goes
            // into all three channels. Inputs outside 0 to 1 do not fit in a byte.
            rgb[rgbOffset] = rgb[rgbOffset + 1] = rgb[rgbOffset + 2] = (byte)((color[colorOffset] * 255) + 0.5);
        }
        
        internal override void ToDeviceComponents(double[] components, int offset, double[] target, int targetOffset)
        {
            // Gray needs no conversion, so the one component is copied unchanged.
            target[targetOffset] = components[offset];
        }

        internal override PdfColor CreateColor(double[] components)
        {
            // A null or empty array gives a black colour with value 0.
            if (components == null || components.Length == 0)
            {
                components = new double[1];
            }
            PdfGrayColor color = new PdfGrayColor(components[0]);
            return color;
        }
    }
}
