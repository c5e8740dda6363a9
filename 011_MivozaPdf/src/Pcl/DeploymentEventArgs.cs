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

        /// <summary>
        /// Reads the markers up to the frame header: size, components, Adobe marker and Exif orientation.
        /// </summary>
        internal void CleanStore()
        {
            throw new PdfUnsupportedDataException("DCTDecode is not supported.");
        }

        /// <summary>
        /// Gets whether the data holds an Adobe (APP14) marker.
        /// </summary>
        internal bool QuoteMemory { get; private set; }

        /// <summary>
        /// Gets the number of color components of the frame.
        /// </summary>
        internal int RebuildTreeNode { get; private set; }

        /// <summary>
        /// Gets the Exif orientation (1 to 8, 1 when the data holds none).
        /// </summary>
        internal int FindAddin { get; private set; }

        /// <summary>
        /// Gets the width of the frame in pixels.
        /// </summary>
        internal int DetachTextFile { get; private set; }

        /// <summary>
        /// Gets the height of the frame in pixels.
        /// </summary>
        internal int RemoveMenuItem { get; private set; }

        internal void RemoveAspect(bool isCmyk)
        {
        }

        internal void NavigateGroup(PdfStream output, bool scanData)
        {
            throw new PdfUnsupportedDataException("DCTDecode is not supported.");
        }
    }
}
