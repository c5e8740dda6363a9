namespace Mivoza.Pdf.Pcl
{
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;

    /// <summary>
    /// JBIG2 (/JBIG2Decode) decoder of the stream filters. The decoder itself is not in this source; until it is
    /// written, decoding reports the data as unsupported.
    /// </summary>
    internal class DatabaseTree
    {
        internal DatabaseTree(PdfCosDictionary decodeParams)
        {
        }

        internal void DisableActivator(Stream input, PdfBlockStream output)
        {
            throw new PdfUnsupportedDataException("JBIG2Decode is not supported.");
        }
    }
}
