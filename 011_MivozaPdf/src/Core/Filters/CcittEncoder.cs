using Mivoza.Pdf.Core.Exceptions;

namespace Mivoza.Pdf.Core.Filters
{
    /// <summary>
    /// CCITT Group 4 encoder of bilevel images. The encoder itself is not in this source; until it
    /// is written, encoding reports the data as unsupported (as the CCITT decoder does).
    /// </summary>
    internal class CcittEncoder
    {
        internal CcittEncoder(int width, int height, PdfStream input)
        {
        }

        internal PdfStream Encode()
        {
            throw new PdfUnsupportedDataException("CCITT Group 4 encoding is not supported.");
        }
    }
}
