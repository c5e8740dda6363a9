/*
 * Opens a ZIP attachment and first probes it as an OOXML package, using at most 100 entries no
 * more than two folders deep. When the OOXML factory recognises those entries, its extractor
 * handles them; otherwise the archive is expanded with the configured limits and typed as Zip.
 * Only ArchiveException becomes corrupt_file here; other exceptions reach the caller.
 */
using System.Linq;
using SharpCompress.Archives.Zip;
using ElveNix.Extraction.Extractors.OOXML;
using ElveNix.IO;
using System.Collections.Generic;
using SharpCompress.Archives;
using SharpCompress.Common;

namespace ElveNix.Extraction.Extractors {
    public class ZIPExtractor : IFileExtractor {
        /// <summary>
        /// A ZIP holding only its end-of-central-directory record is 22 bytes, so anything larger
        /// with no usable entries is reported as corrupt.
        /// </summary>
        private const int EMPTY_ZIP_ARCHIVE_SIZE = 22;
        private const int OOXML_FOLDER_DEPTH = 2;
        private const int OOXML_MAX_SUB_FILES = 100;

        private readonly SyncData syncData;
        public IOOXMLExtractorFactory OOXMLExtractorFactory { get; set; }

        protected virtual IOOXMLExtractorFactory GetOOXMLExtractorFactory(SyncData syncData) {
            return new OOXMLExtractorFactory(syncData);
        }

        public ZIPExtractor(SyncData syncData) {
            this.syncData = syncData;
            this.OOXMLExtractorFactory = GetOOXMLExtractorFactory(syncData);
        }

        public void Extract(IScannedDataBuilder responseBuilder, Attachment attachment) {
            using (var stream = StreamManagerSingleton.Instance.GetStream("ZIPExtractor")) {
                stream.Write(attachment.Bytes, 0, attachment.Bytes.Length);

                try {
                    using (var archive = ZipArchive.Open(stream)) {
                        CompressedArchiveExtractor extractor = new CompressedArchiveExtractor(syncData.Options);
                        // Explicit limits replace the configured FolderDepth and MaxSubFiles for
                        // this probe only.
                        IEnumerable<IArchiveEntry> ooXmlEntries = extractor.GetEntries(archive, OOXML_FOLDER_DEPTH, OOXML_MAX_SUB_FILES);

                        if (ooXmlEntries.Any()) {
                            IOOXMLExtractor ooXmlExtractor = OOXMLExtractorFactory.GetOOXMLExtractor(ooXmlEntries);
                            if (ooXmlExtractor != null) {
                                ooXmlExtractor.Extract(responseBuilder, ooXmlEntries);
                            } else {
                                // The generic path reads the archive again with the configured
                                // limits, not the probe list.
                                extractor.Extract(responseBuilder, archive);
                                responseBuilder.SetIdentifiedType(FileNameExtension.Zip);
                            }
                        } else if (attachment.Bytes.Length > EMPTY_ZIP_ARCHIVE_SIZE) {
                            responseBuilder.SetFoundationCode(FoundationCode.corrupt_file);
                        }
                    }
                } catch (ArchiveException) {
                    responseBuilder.SetFoundationCode(FoundationCode.corrupt_file);
                }
            }
        }
    }
}
