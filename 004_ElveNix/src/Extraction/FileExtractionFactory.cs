/*
 * Maps each supported file type to one extractor created up front and shared across calls; the
 * shown extractors keep only constructor-set state in fields. Any type without an entry falls back
 * to the TXT extractor.
 */
using System.Collections.Generic;
using ElveNix.Extraction.Extractors;
using ElveNix.IO;

namespace ElveNix.Extraction {
    public class FileExtractionFactory : IFileExtractionFactory {
        private readonly Dictionary<FileNameExtension, IFileExtractor> extractors;

        public FileExtractionFactory(SyncData syncData) {
            extractors = new Dictionary<FileNameExtension, IFileExtractor> {
                { FileNameExtension.Pdf, new PDFExtractor(syncData) },
                { FileNameExtension.Zip, new ZIPExtractor(syncData) },
                { FileNameExtension.GZip, new GZIPExtractor(syncData) },
                { FileNameExtension.SevenZip, new SevenZIPExtractor(syncData) },
                { FileNameExtension.CompoundBinary, new CompoundBinaryExtractor(syncData) },
                { FileNameExtension.Txt, new TXTExtractor(syncData) }
            };
        }

        /// <summary>
        /// CompoundBinary, for example, returns the shared CompoundBinaryExtractor, while a type
        /// absent from the map gets TXTExtractor and is decoded as text.
        /// </summary>
        public IFileExtractor GetFileExtractor(FileNameExtension fileType) {
            if (extractors.ContainsKey(fileType)) {
                return extractors[fileType];
            }

            return extractors[FileNameExtension.Txt];
        }
    }
}
