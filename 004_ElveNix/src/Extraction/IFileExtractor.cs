/*
 * Extracts an attachment's content into the scanned-data builder passed in.
 */
using ElveNix.IO;

namespace ElveNix.Extraction
{
    public interface IFileExtractor
    {
        void Extract(IScannedDataBuilder responseBuilder, Attachment attachment);
    }
}
