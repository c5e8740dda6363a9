namespace Mivoza.Pdf.Pcl
{
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Core.Exceptions;

    /// <summary>
    /// JPEG (/DCTDecode) decoder of the stream filters. The decoder itself is not in this source; until it is
    /// written, decoding reports the data as unsupported.
    /// </summary>
    internal class DeploymentEventArgs
    {
        internal DeploymentEventArgs(Stream input)
        {
        }

        internal void RemoveAspect(bool isCmyk)
        {
        }

        internal void NavigateGroup(PdfStream output, bool scanData)
        {
            throw new PdfUnsupportedDataException("DCTDecode is not supported.");
        }
    }
}
