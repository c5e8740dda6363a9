namespace Mivoza.Pdf.Pcl
{
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;

    /// <summary>
    /// CCITT fax (/CCITTFaxDecode) decoder of the stream filters. The decoder itself is not in this source; until it is
    /// written, decoding reports the data as unsupported.
    /// </summary>
    internal class AspectScope
    {
        internal AspectScope(PdfCosDictionary decodeParams)
        {
        }

        internal void TogglePath(Stream input, PdfBlockStream output)
        {
            throw new PdfUnsupportedDataException("CCITTFaxDecode is not supported.");
        }

        /// <summary>
        /// Resets the decoder before the next strip of a TIFF image.
        /// </summary>
        internal void ClearResource()
        {
        }
    }
}
