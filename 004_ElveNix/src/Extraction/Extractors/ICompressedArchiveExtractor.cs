/*
 * Extracts entries from a SharpCompress archive into the scanned-data builder and turns single
 * entries into Attachments. It also lists entries, optionally limited by folder depth and by the
 * number of sub-files.
 */
using System.Collections.Generic;
using SharpCompress.Archives;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors
{
    public interface ICompressedArchiveExtractor
    {
        void Extract(IScannedDataBuilder responseBuilder, IArchive archive);

        Attachment ExtractEntry(IArchiveEntry entry);

        IEnumerable<IArchiveEntry> GetEntries(IArchive archive);

        IEnumerable<IArchiveEntry> GetEntries(IArchive archive, int folderDepth);

        IEnumerable<IArchiveEntry> GetEntries(IArchive archive, int folderDepth, int maxSubFiles);
    }
}
