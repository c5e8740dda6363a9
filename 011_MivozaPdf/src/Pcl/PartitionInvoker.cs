namespace Mivoza.Pdf.Pcl
{
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;

    /// <summary>
    /// JPEG 2000 (/JPXDecode) decoder of the stream filters. The decoder itself is not in this source; until it is
    /// written, decoding reports the data as unsupported.
    /// </summary>
    internal class PartitionInvoker
    {
        internal void BuildNode(Stream input, PdfBlockStream output)
        {
            throw new PdfUnsupportedDataException("JPXDecode is not supported.");
        }
    }
}
