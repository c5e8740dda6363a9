/*
 * Opens a 7-Zip attachment from a pooled stream and extracts its entries through
 * CompressedArchiveExtractor. Any exception raised during that extraction marks the attachment
 * encrypted, while failures in SevenZipArchive.Open reach the caller.
 */
using SharpCompress.Archives.SevenZip;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors {
    public class SevenZIPExtractor : IFileExtractor {
        private readonly SyncData syncData;

        public SevenZIPExtractor(SyncData syncData) {
            this.syncData = syncData;
        }

        public void Extract(IScannedDataBuilder responseBuilder, Attachment attachment) {
            using (var stream = StreamManagerSingleton.Instance.GetStream("GZIPExtractor")) {
                stream.Write(attachment.Bytes, 0, attachment.Bytes.Length);
                var zipArchive = SevenZipArchive.Open(stream);
                CompressedArchiveExtractor extractor = new CompressedArchiveExtractor(syncData.Options);
                try {
                    extractor.Extract(responseBuilder, zipArchive);
                } catch {
                    responseBuilder.MarkAsEncrypted();
                }
            }
        }
    }
}
