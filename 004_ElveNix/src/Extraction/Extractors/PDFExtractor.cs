/*
 * Loads a PDF attachment from a pooled stream and, when attachment scanning is on, sets its page
 * text and runs each configured metadata extractor against the document information dictionary.
 * The document is parsed even with scanning off, so protection and damage are still reported: a
 * wrong-password exception marks it encrypted and any other failure sets corrupt_file.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Mivoza.Pdf;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors {
    public class PDFExtractor : IFileExtractor {
        private readonly SyncData syncData;

        public PDFExtractor(SyncData syncData) {
            this.syncData = syncData;
        }

        public void Extract(IScannedDataBuilder responseBuilder, Attachment attachment) {
            PdfFixedDocument pdfDocument;

            using (var stream = StreamManagerSingleton.Instance.GetStream("PDFExtractor")) {
                stream.Write(attachment.Bytes, 0, attachment.Bytes.Length);
                try {
                    pdfDocument = new PdfFixedDocument(stream);
                    if (syncData.HasAttachmentScanning) {
                        ExtractPlainText(responseBuilder, pdfDocument);
                        syncData.Extractors.ForEach(extractor => ExtractMetaData(responseBuilder, pdfDocument, extractor));
                    }
                } catch (PdfInvalidPasswordException) {
                    responseBuilder.MarkAsEncrypted();
                } catch(Exception e) {
                    responseBuilder.SetFoundationCode(FoundationCode.corrupt_file);
                    return;
                }
            }
        }

        /// <summary>
        /// A lone tab fragment becomes a space and CRLF becomes Environment.NewLine, and a line
        /// break follows every page, so two pages holding 'A' and 'B' give 'A', newline, 'B',
        /// newline.
        /// </summary>
        private void ExtractPlainText(IScannedDataBuilder responseBuilder, PdfFixedDocument pdfDocument) {
            StringBuilder plainText = new StringBuilder();

            foreach (PdfPage page in pdfDocument.Pages) {
                foreach (PdfTextFragment fragment in new PdfContentExtractor(page).ExtractTextFragments()) {
                    if (fragment.Text == "\t") {
                        plainText.Append(" ");
                    } else if (fragment.Text == "\r\n") {
                        plainText.Append(Environment.NewLine);
                    } else if (fragment.Text.Contains("\r\n")) {
                        var fragmentText = fragment.Text.Replace("\r\n", Environment.NewLine);
                        plainText.Append(fragmentText);
                    } else {
                        plainText.Append(fragment.Text);
                    }
                }

                plainText.AppendLine();
            }

            responseBuilder.SetPlainText(plainText.ToString());
        }

        private void ExtractMetaData(IScannedDataBuilder responseBuilder, PdfFixedDocument pdfDoc, Extractor extractor) {
            // Extractors with any other Method are skipped; a metadata extractor always adds one
            // property set, empty when the dictionary is missing or holds no strings.
            if (extractor.Method == MethodType.metadata) {
                var customProperties = new List<CustomProperty>();

                if (pdfDoc.DocumentInformation != null && pdfDoc.DocumentInformation.CosDictionary != null) {
                    foreach (var key in pdfDoc.DocumentInformation.CosDictionary.Keys) {
                        var value = pdfDoc.DocumentInformation.CosDictionary[key] as PdfCosString;
                        // Only string values are kept, and a key such as '/Author' is stored as
                        // 'Author'.
                        if (value != null) {
                            customProperties.Add(new CustomProperty {
                                Name = key.TrimStart('/'),
                                Value = value.Value
                            });
                        }
                    }
                }

                responseBuilder.AddExtractedData(new MetaDataCustomPropertySet() {
                    Type = MetaDataBaseType.property_set,
                    ExtractorId = extractor.Id,
                    Location = "DocumentInformation",
                    CustomProperties = customProperties
                });
            }
        }
    }
}
