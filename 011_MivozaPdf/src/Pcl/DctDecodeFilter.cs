/*
 * Wraps a JpegDecoder. The constructor works out once, from the /ColorSpace in the decode
 * parameters, whether the image is CMYK. Decode then builds a new decoder for each stream, passes
 * it that flag and decodes into the destination.
 */
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    internal class DctDecodeFilter
    {
        /// <summary>
        /// Returns true for a /DeviceCMYK or /CMYK name, or for an /ICCBased array whose profile
        /// stream has /N equal to 4; any other value, or no /ColorSpace, gives false.
        /// </summary>
        private bool IsCmykColorSpace(PdfCosDictionary decodeParams)
        {
            bool result = false;
            PdfCosName currentName = decodeParams[PdfNames.ColorSpace] as PdfCosName;

            if (currentName != null)
            {
                result = currentName.Value == "/DeviceCMYK" || currentName.Value == "/CMYK";
            }
            else
            {
                PdfCosArray currentArray = decodeParams[PdfNames.ColorSpace] as PdfCosArray;

                if (currentArray != null && currentArray.Length > 0)
                {
                    currentName = currentArray[0] as PdfCosName;

                    if (currentName != null && currentName.Value == "/ICCBased")
                    {
                        PdfCosStream stream1 = currentArray[1] as PdfCosStream;

                        if (stream1 != null)
                        {
                            // A stream with no /N reads as 0, so it is not treated as CMYK.
                            result = stream1.GetKeyValueAsInteger(PdfNames.N, 0) == 4;
                        }
                    }
                }
            }
            return result;
        }

        internal void Decode(Stream stream, PdfStream destStream, bool scanData)
        {
            JpegDecoder args = new JpegDecoder(stream);
            // isCmyk stays false when the filter was built with null parameters.
            args.SetCmyk(isCmyk);
            args.Decode(destStream, scanData);
        }

        private PdfCosDictionary decodeParams;
        internal DctDecodeFilter(PdfCosDictionary decodeParams)
        {
            this.decodeParams = decodeParams;
            if (this.decodeParams != null)
            {
                this.decodeParams.GetKeyValueAsString("/ColorSpace", "");
                isCmyk = IsCmykColorSpace(this.decodeParams);
            }
        }

        private bool isCmyk;

        internal bool InlineImage
        {
            get => inlineImage;
            set => inlineImage = value;
        }
        private bool inlineImage;
    }
}
