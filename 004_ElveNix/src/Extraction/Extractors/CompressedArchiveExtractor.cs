/*
 * Turns the entries of an already opened archive into sub-attachments on the scan builder,
 * applying the configured limits. GetEntries drops directories, nameless, empty and too deeply
 * nested entries and reads at most one entry past the limit, so Extract can tell the limit was
 * exceeded. ExtractEntry copies each entry into a byte array named after the entry's file name.
 * The ZIP, GZIP, 7-Zip and TAR extractors each create one of these per call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using SharpCompress.Archives;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors {
    public class CompressedArchiveExtractor : ICompressedArchiveExtractor {
        private readonly AttachmentOptions options;

        public CompressedArchiveExtractor(AttachmentOptions options) {
            this.options = options;
        }

        public void Extract(IScannedDataBuilder responseBuilder, IArchive archive) {
            IEnumerable<IArchiveEntry> entries = GetEntries(archive);

            // GetEntries returned up to MaxSubFiles + 1 entries, so an element at index
            // MaxSubFiles means the limit was passed; with MaxSubFiles 10, an eleventh entry sets
            // zip_limit_reached and only the first ten are kept.
            if (entries.ElementAtOrDefault(options.MaxSubFiles) != null) {
                responseBuilder.SetFoundationCode(FoundationCode.zip_limit_reached);
                entries = entries.Take(options.MaxSubFiles);
            }

            foreach (var entry in entries) {
                if (entry.IsEncrypted) {
                    responseBuilder.MarkAsEncrypted();
                    // Stops at the first encrypted entry; sub-attachments already added for
                    // earlier entries stay on the builder.
                    return;
                }

                Attachment newAttachment = ExtractEntry(entry);
                responseBuilder.AddSubAttachment(newAttachment);
            }
        }

        public Attachment ExtractEntry(IArchiveEntry entry) {
            using (var memoryStream = StreamManagerSingleton.Instance.GetStream("CompressedArchiveExtractor." + entry.Key) as Microsoft.IO.RecyclableMemoryStream) {
                using (var contentStream = entry.OpenEntryStream()) {
                    contentStream.CopyTo(memoryStream);

                    // GetBuffer returns the pooled buffer, which can be longer than the data, so
                    // only Length bytes are copied into the attachment.
                    byte[] buffer = memoryStream.GetBuffer();

                    var attachment = new Attachment {
                        Name = GetEntryName(entry.Key),
                        Bytes = new byte[memoryStream.Length]
                    };

                    Buffer.BlockCopy(buffer, 0, attachment.Bytes, 0, attachment.Bytes.Length);

                    return attachment;
                }
            }
        }

        private string GetEntryName(string key) {
            string entryName = key;
            try {
                if (!string.IsNullOrWhiteSpace(key)) {
                    // combine invalid and file characters
                    var invalidPathChars = Path.GetInvalidPathChars();
                    var invalidFileNameChars = Path.GetInvalidFileNameChars();
                    var invalidChars = new char[invalidPathChars.Length + invalidFileNameChars.Length];
                    invalidPathChars.CopyTo(invalidChars, 0);
                    invalidFileNameChars.CopyTo(invalidChars, invalidPathChars.Length);

                    // The folder part is dropped only when the last path segment holds none of the
                    // invalid characters, so 'docs/a.txt' becomes 'a.txt'; otherwise, and on any
                    // exception, the full key is kept.
                    if (Path.GetFileName(key).IndexOfAny(invalidChars) == -1) {
                        entryName = new FileInfo(key).Name;
                    }
                }
            } catch {
            }

            return entryName;
        }

        public IEnumerable<IArchiveEntry> GetEntries(IArchive archive) {
            return GetEntries(archive, options.FolderDepth);
        }

        public IEnumerable<IArchiveEntry> GetEntries(IArchive archive, int folderDepth) {
            return GetEntries(archive, folderDepth, options.MaxSubFiles + 1);
        }

        public IEnumerable<IArchiveEntry> GetEntries(IArchive archive, int folderDepth, int maxSubFiles) {
            // Filtering runs before Take, so the cap counts only kept entries, and ToList
            // materializes them so Extract can enumerate the result twice without re-reading the
            // archive.
            return archive.Entries.Where(e => IncludeEntry(e, folderDepth)).Take(maxSubFiles).ToList();
        }

        private bool IncludeEntry(IArchiveEntry entry, int folderDepth) {
            // Remove null entries
            if (entry == null) {
                return false;
            }

            // Remove directory entries
            if (entry.IsDirectory) {
                return false;
            }

            // Remove empty entries
            if (entry.CompressionType != SharpCompress.Common.CompressionType.GZip && entry.Size == 0) {
                return false;
            }

            // Remove entries with no name
            if (entry.Key == null) {
                return false;
            }

            // Remove entries whose folder depth is too great
            if (FolderDepthCount(entry.Key) > folderDepth) {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Counts forward slashes only, so 'a/b/c.txt' has depth 2 and a backslash-separated key
        /// counts as depth 0.
        /// </summary>
        private int FolderDepthCount(string entryKey) {
            int folderDepth = 0;

            char[] entryKeyChars = entryKey.ToCharArray();
            for (int i = entryKeyChars.Length - 1; i >= 0; --i) {
                if (entryKeyChars[i] == '/') {
                    ++folderDepth;
                }
            }

            return folderDepth;
        }
    }
}
