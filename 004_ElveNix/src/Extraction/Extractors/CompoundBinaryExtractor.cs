/*
 * Opens an OLE compound binary attachment, gathers the names of every storage and stream inside
 * it, and hands the compound file plus that name list to the extractor the MSO factory picks for
 * those names. When no extractor fits, the builder gets the Unsupported type. When anything throws
 * during loading or extraction, it gets Unsupported plus corrupt_file.
 */
using System;
using System.Collections.Generic;
using OpenMcdf;
using ElveNix.Extraction.Extractors.MSO;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors {
    public class CompoundBinaryExtractor : IFileExtractor {
        protected readonly SyncData syncData;
        public IMSOExtractorFactory MSOExtractorFactory { get; set; }

        /// <summary>
        /// Called from the constructor, so an override runs before any derived constructor body and
        /// may rely only on the syncData argument.
        /// </summary>
        protected virtual IMSOExtractorFactory GetMSOExtractorFactory(SyncData syncData) {
            return new MSOExtractorFactory(syncData);
        }

        public CompoundBinaryExtractor(SyncData syncData) {
            this.syncData = syncData;
            this.MSOExtractorFactory = GetMSOExtractorFactory(syncData);
        }

        public void Extract(IScannedDataBuilder responseBuilder, Attachment attachment) {
            using (var stream = StreamManagerSingleton.Instance.GetStream("CompoundBinaryExtractor")) {
                try {
                    stream.Write(attachment.Bytes, 0 , attachment.Bytes.Length);
                    CompoundFile compoundFile = new CompoundFile(stream);
                    IEnumerable<string> entries = GetEntries(compoundFile);

                    IMSOFileExtractor extractor = MSOExtractorFactory.GetMSOFileExtractor(entries);

                    if (extractor != null) {
                        extractor.Extract(responseBuilder, compoundFile, entries);
                    } else {
                        responseBuilder.SetIdentifiedType(FileNameExtension.Unsupported);
                    }
                } catch (Exception e) {
                    responseBuilder.SetIdentifiedType(FileNameExtension.Unsupported);
                    responseBuilder.SetFoundationCode(FoundationCode.corrupt_file);
                }
            }
        }

        /// <summary>
        /// Walks the root storage recursively and collects bare entry names, not paths, so the same
        /// name in two storages appears twice.
        /// </summary>
        private IEnumerable<string> GetEntries(CompoundFile compoundFile) {
            List<string> entries = new List<string>();

            Action<CFItem> action = x => {
                entries.Add(x.Name);
            };

            compoundFile.RootStorage.VisitEntries(action, true);

            return entries;
        }
    }
}
