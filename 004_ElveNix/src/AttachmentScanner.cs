/*
 * Builds the ScannedData for one attachment by running three steps against a shared builder:
 * identifying the file type, extracting content with an extractor chosen for that type, and, when
 * the sync data enables attachment scanning, hashing the bytes. The collaborators are created
 * through virtual factory methods in the constructor and exposed as settable properties, so they
 * can be swapped either by subclassing or after construction.
 */
using NLog;
using System;
using System.Linq;
using ElveNix.Identification;
using ElveNix.IO;
using ElveNix.Crypto;
using ElveNix.Extraction;

namespace ElveNix
{
    public class AttachmentScanner : IAttachmentScanner
    {
        private static readonly Logger logger = LogManager.GetCurrentClassLogger();

        private readonly SyncData syncData;

        public IFileTypeCheckerFactory FileTypeCheckerFactory { get; set; }
        public IFileTypeIdentifierOrcherstrator FileTypeIdentifierOrcherstrator { get; set; }
        public IFileExtractionFactory FileExtractionFactory { get; set; }
        public IFileHash FileHash { get; set; }

        protected virtual IFileTypeIdentifierOrcherstrator GetFileTypeIdentifierOrcherstrator()
        {
            return new FileTypeIdentifierOrcherstrator();
        }

        protected virtual IFileTypeCheckerFactory GetFileTypeCheckerFactory()
        {
            return new FileTypeCheckerFactory();
        }

        protected virtual IScannedDataBuilder CreateScannedDataBuilder(Attachment attachment = null)
        {
            return new ScannedDataBuilder(attachment);
        }

        protected virtual IFileExtractionFactory GetFileExtractionFactory(SyncData syncData)
        {
            return new FileExtractionFactory(syncData);
        }

        protected virtual IFileHash GetFileHash()
        {
            return new SHA256FileHash();
        }

        /// <summary>
        /// Each property is filled by its overridable factory method; the orchestrator, the checker
        /// factory and the hash take no sync data, while the extraction factory does.
        /// </summary>
        public AttachmentScanner(SyncData syncData)
        {
            this.syncData = syncData;

            FileTypeCheckerFactory = GetFileTypeCheckerFactory();
            FileTypeIdentifierOrcherstrator = GetFileTypeIdentifierOrcherstrator();
            FileExtractionFactory = GetFileExtractionFactory(syncData);
            FileHash = GetFileHash();
        }

        public ScannedData Scan(Attachment attachment)
        {
            if (attachment == null)
            {
                throw new ArgumentNullException(nameof(attachment), $"Parameter {nameof(attachment)} is null.");
            }

            logger.Debug("Scanning attachment {attachment_id}", attachment.Id);

            IScannedDataBuilder scannedData = CreateScannedDataBuilder(attachment);

            // Identify has to run first, because Extract picks its extractor from the identified
            // extension already stored in the builder.
            Identify(scannedData, attachment);
            Extract(scannedData, attachment);

            if (syncData.HasAttachmentScanning)
            {
                ComputeHash(scannedData, attachment);
            }

            return scannedData.GetResult();
        }

        protected virtual void Identify(IScannedDataBuilder builder, Attachment attachment)
        {
            logger.Debug("Identifying attachment {attachment_id}", attachment.Id);

            // See if the type suggested by the name is the same as what we parse.
            var fileNameExtension = FileNameExtension.CreateFromFileName(attachment.Name);
            builder.SetSuggestedType(fileNameExtension);
            // CreateFromFileName throws if the name is null and lowercases the extension, so
            // 'report.PDF' suggests 'pdf'. The checker for that extension, if one exists, confirms
            // the type; only when there is none or its CheckType fails does the orchestrator's
            // general identifier examine the attachment and record its findings through the
            // builder.
            var typedChecker = FileTypeCheckerFactory.GetFileTypeChecker(fileNameExtension);

            if(typedChecker != null && typedChecker.CheckType(attachment))
            {
                logger.Debug("Attachment {attachment_id} identified as its suggested type.", attachment.Id);
                builder.SetIdentifiedType(typedChecker.FileType);
            }
            else
            {
                logger.Debug("Attachment {attachment_id} not identified as its suggested type.", attachment.Id);
                FileTypeIdentifierOrcherstrator
                    .GetTypeIdentifier()
                    .Identify(builder, attachment);
            }
        }

        protected virtual void Extract(IScannedDataBuilder builder, Attachment attachment)
        {
            logger.Debug("Extracting attachment {attachment_id}", attachment.Id);

            // An empty attachment is marked with the zero_bytes foundation code and is never
            // passed to an extractor; a null Bytes array would throw here.
            if(attachment.Bytes.Length == 0)
            {
                logger.Info("Attachment {attachment_id} has no bytes", attachment.Id);
                builder.SetFoundationCode(FoundationCode.zero_bytes);
                return;
            }

            // GetResult is called mid-build only to read the identified extension; when no
            // extractor is registered for it, nothing is extracted and the case is only logged at
            // Info level.
            var extractor = FileExtractionFactory
                .GetFileExtractor(builder.GetResult().IdentifiedExtension);
            if (extractor != null)
            {
                extractor.Extract(builder, attachment);
            }
            else
            {
                logger.Info("Can't extract data from attachment {attachment_id} as no Extractor exists", attachment.Id);
            }
        }

        /// <summary>
        /// Delegates to FileHash, a SHA-256 hash unless replaced, passing it the same builder.
        /// </summary>
        protected virtual void ComputeHash(IScannedDataBuilder builder, Attachment attachment)
        {
            FileHash.ComputeHash(builder, attachment);
        }
    }
}
