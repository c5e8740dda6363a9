using System.Collections.Generic;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the Pattern colorspace: colors paint with a pattern instead of components.
    /// </summary>
    public class PdfPatternColorSpace : PdfColorSpace
    {
        private PdfPattern pattern;

        /// <summary>
        /// Initializes a new instance of the PdfPatternColorSpace class with the pattern it paints.
        /// </summary>
        public PdfPatternColorSpace(PdfPattern pattern)
            : base(new PdfCosArray(new List<PdfCosObject> { PdfNames.Pattern, PdfNames.DeviceRGB }))
        {
            this.pattern = pattern;
            this.type = PdfColorSpaceType.Pattern;
        }

        /// <summary>
        /// Gets the pattern.
        /// </summary>
        public PdfPattern Pattern
        {
            get
            {
                return this.pattern;
            }
        }

        /// <summary>
        /// The color space array [/Pattern base]; entry 1 names the color space of an uncolored
        /// pattern's paint color.
        /// </summary>
        internal PdfCosArray CosArray
        {
            get
            {
                return this.CosColorSpace as PdfCosArray;
            }
        }

        internal override string Name
        {
            get
            {
                return "/Pattern";
            }
        }

        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                return PdfColorSpaceType.Pattern;
            }
        }
    }
}
