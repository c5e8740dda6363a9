/*
 * Transparency group dictionary with typed access to its color space and to its isolated and
 * knockout flags. Each property reads from or writes straight to the underlying COS dictionary,
 * except the color space, which is also kept as a parsed object.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    public class PdfTransparencyGroup : PdfGroupXObject
    {
        private PdfColorSpace colorSpace;

        public PdfTransparencyGroup()
        {
            // The implicit base constructor has already created the dictionary with /Type /Group,
            // so a new group carries both entries.
            this.cosGroup[PdfNames.S] = PdfNames.Transparency;
        }

        internal PdfTransparencyGroup(PdfCosDictionary cosDictionary) : base(cosDictionary)
        {
            // A group read from a file keeps a null color space when it has no /CS entry.
            PdfCosObject cs = cosDictionary[PdfNames.CS];

            if (cs != null)
            {
                this.colorSpace = PdfColorSpace.CreateFromCosColorSpace(cs);
            }
        }

        public PdfColorSpace ColorSpace
        {
            get
            {
                return this.colorSpace;
            }

            // Keeps the parsed object and the /CS entry in step; assigning null stores a null
            // value under /CS.
            set
            {
                this.colorSpace = value;

                if (this.colorSpace != null)
                {
                    this.cosGroup[PdfNames.CS] = colorSpace.CosColorSpace;
                }
                else
                {
                    this.cosGroup[PdfNames.CS] = null;
                }
            }
        }

        public bool Isolated
        {
            get
            {
                // An absent /I entry reads as false, as does an absent /K entry for Knockout.
                return this.cosGroup.GetKeyValueAsBool(PdfNames.I, false);
            }

            set
            {
                this.cosGroup[PdfNames.I] = new PdfCosBoolean(value);
            }
        }

        public bool Knockout
        {
            get
            {
                return this.cosGroup.GetKeyValueAsBool(PdfNames.K, false);
            }

            set
            {
                this.cosGroup[PdfNames.K] = new PdfCosBoolean(value);
            }
        }
    }
}
