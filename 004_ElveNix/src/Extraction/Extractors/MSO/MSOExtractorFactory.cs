/*
 * Chooses a format-specific extractor for a compound file by testing the names of its entries,
 * checking for an encrypted OOXML package first and then for Word, Excel and PowerPoint binary
 * streams. Each extractor it creates receives the same sync data the factory was built with.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElveNix.Extraction.Extractors.OOXML;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors.MSO
{
    public class MSOExtractorFactory : IMSOExtractorFactory
    {
        public const string OOXML_ENCRYPTION_INFO = "EncryptionInfo";
        public const string OOXML_ENCRYPTED_PACKAGE = "EncryptedPackage";
        public const string MSO_SUMMARY_INFO = "SummaryInformation";
        public const string MSO_DOCUMENT_SUMMARY_INFO = "DocumentSummaryInformation";
        public const string MSO_WORD_DOCUMENT = "WordDocument";
        public const string MSO_WORKBOOK = "Workbook";
        public const string MSO_BOOK = "Book";
        public const string MSO_POWERPOINT_DOCUMENT = "PowerPoint Document";
        public const string MSO_POWERPOINT_CURRENT_USER = "Current User";
        /// <summary>
        /// The two property-set names are matched with this character prepended, so an entry must
        /// be this character followed immediately by the name.
        /// </summary>
        public const char MSO_INFO_PREFIX = (char)0x05;

        protected readonly SyncData syncData;

        public MSOExtractorFactory(SyncData syncData)
        {
            this.syncData = syncData;
        }

        public IMSOFileExtractor GetMSOFileExtractor(IEnumerable<string> entries)
        {
            // Enumerable.Contains on strings compares exactly and case-sensitively, so names must
            // match the constants character for character.
            bool encrypted       = entries.Contains(OOXML_ENCRYPTION_INFO);
            bool encryptedPackage = entries.Contains(OOXML_ENCRYPTED_PACKAGE);
            bool summary         = entries.Contains(MSO_INFO_PREFIX + MSO_SUMMARY_INFO);
            bool docummarySummary = entries.Contains(MSO_INFO_PREFIX + MSO_DOCUMENT_SUMMARY_INFO);
            bool word            = entries.Contains(MSO_WORD_DOCUMENT);
            bool workbook        = entries.Contains(MSO_WORKBOOK);
            bool book            = entries.Contains(MSO_BOOK);
            bool powerpoint      = entries.Contains(MSO_POWERPOINT_DOCUMENT);
            bool currentUser     = entries.Contains(MSO_POWERPOINT_CURRENT_USER);

            // Tested first, so a container holding both encryption entries and Word or Excel
            // streams still gets the encrypted extractor.
            if(encrypted && encryptedPackage)
            {
                return new EncryptedOOXMLExtractor(syncData);
            }
            // Word precedes Excel, so a container with both WordDocument and Workbook becomes a
            // DOC extraction.
            if (summary && docummarySummary && word)
            {
                return new DOCExtractor(syncData);
            }
            // Either workbook stream name is accepted.
            if (summary && docummarySummary && (workbook || book))
            {
                return new XLSExtractor(syncData);
            }
            if (summary && docummarySummary && powerpoint && currentUser)
            {
                return new PPTExtractor(syncData);
            }
            // Null when no pattern matches, including when either summary stream is absent.
            return null;
        }
    }
}
