/*
 * Expands a TAR archive into sub-attachments via CompressedArchiveExtractor. The attachment
 * overload wraps the bytes in a pooled stream, and the stream overload lets GZIPExtractor pass
 * decompressed data directly.
 */
using System.IO;
using SharpCompress.Archives.Tar;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors {
    public class TARExtractor : IFileExtractor {
        private readonly AttachmentOptions options;

        public TARExtractor(AttachmentOptions options) {
            this.options = options;
        }

        public void Extract(IScannedDataBuilder responseBuilder, Attachment attachment) {
            using (var stream = StreamManagerSingleton.Instance.GetStream("TARExtractor", attachment.Bytes, 0, attachment.Bytes.Length)) {
                Extract(responseBuilder, stream);
            }
        }

        /// <summary>
        /// Does not dispose the stream; the caller owns it.
        /// </summary>
        public void Extract(IScannedDataBuilder responseBuilder, Stream stream) {
            var tarArchive = TarArchive.Open(stream);
            var extractor = new CompressedArchiveExtractor(options);
            extractor.Extract(responseBuilder, tarArchive);
        }
    }
}
