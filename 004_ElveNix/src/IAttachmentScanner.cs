/*
 * Scans one attachment and returns the ScannedData result for it.
 */
using ElveNix.IO;

namespace ElveNix
{
    public interface IAttachmentScanner
    {
        ScannedData Scan(Attachment attachment);
    }
}
