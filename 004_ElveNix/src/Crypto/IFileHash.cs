/*
 * Hashes an attachment, with the scanned-data builder passed in to receive the outcome.
 */
using ElveNix.IO;

namespace ElveNix.Crypto
{
    public interface IFileHash
    {
        void ComputeHash(IScannedDataBuilder responseBuilder, Attachment attachment);
    }
}
