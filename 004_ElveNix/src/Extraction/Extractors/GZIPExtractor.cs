/*
 * Decompresses the first qualifying member of a GZip attachment. If the result is identified as
 * TAR, its members are added to the builder through TARExtractor; otherwise the decompressed file
 * itself is added as one sub-attachment.
 */
using System.Linq;
using ElveNix.IO;
using ElveNix.Identification.Identifiers;
using SharpCompress.Archives.GZip;

namespace ElveNix.Extraction.Extractors {
    public class GZIPExtractor : IFileExtractor {
        private readonly SyncData syncData;

        public GZIPExtractor(SyncData syncData) {
            this.syncData = syncData;
        }

        public void Extract(IScannedDataBuilder responseBuilder, Attachment attachment) {
            using (var stream = StreamManagerSingleton.Instance.GetStream("GZIPExtractor", attachment.Bytes, 0, attachment.Bytes.Length)) {
                GZipArchive gZipArchive = GZipArchive.Open(stream);

                CompressedArchiveExtractor extractor = new CompressedArchiveExtractor(syncData.Options);

                // Only the first entry that passes the shared filter is used; nothing is added
                // when none passes.
                var gzipArchiveEntry = extractor.GetEntries(gZipArchive).FirstOrDefault();
                if (gzipArchiveEntry != null) {
                    Attachment gzipAttachment = extractor.ExtractEntry(gzipArchiveEntry);

                    if (gzipAttachment != null) {
                        TARIdentifier tarIdentifier = new TARIdentifier(null);
                        if (tarIdentifier.CheckType(gzipAttachment)) {
                            using (var internalStream = StreamManagerSingleton.Instance.GetStream("InternalGZIPExtractor", gzipAttachment.Bytes, 0, gzipAttachment.Bytes.Length)) {
                                TARExtractor internalTarExtractor = new TARExtractor(syncData.Options);
                                // The TAR members go straight onto the same builder, so a .tar.gz
                                // yields its inner files rather than the intermediate tar.
                                internalTarExtractor.Extract(responseBuilder, internalStream);
                            }
                        } else {
                            responseBuilder.AddSubAttachment(gzipAttachment);
                        }
                    }
                }
            }
        }
    }
}
