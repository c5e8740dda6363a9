/*
 * Identifies an attachment's file type, reporting through the scanned-data builder.
 */
using ElveNix.IO;

namespace ElveNix.Identification
{
    public interface IFileTypeIdentifier
    {
        void Identify(IScannedDataBuilder responseBuilder, Attachment attachment);
    }
}
