/*
 * Reports an OOXML package handed over as a compound file: it flags the builder as encrypted and
 * sets the EncryptedOpenXml type without reading any stream.
 */
using System.Collections.Generic;
using OpenMcdf;
using ElveNix.Extraction.Extractors.MSO;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors.OOXML {
    public class EncryptedOOXMLExtractor : IMSOFileExtractor {
        private readonly AttachmentOptions options;

        protected readonly SyncData syncData;

        public EncryptedOOXMLExtractor(SyncData syncData) {
            this.syncData = syncData;
        }

        public void Extract(IScannedDataBuilder responseBuilder, CompoundFile compoundFile, IEnumerable<string> entries) {
            responseBuilder.MarkAsEncrypted();
            responseBuilder.SetIdentifiedType(FileNameExtension.EncryptedOpenXml);
        }
    }
}
