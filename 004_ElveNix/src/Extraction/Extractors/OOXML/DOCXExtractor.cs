/*
 * Pulls plain text from a DOCX package by reading word/document.xml from the entries held by the
 * OOXML base class and flattening the body's direct paragraphs and tables into lines. Text is
 * gathered by a recursive walk, and each non-empty paragraph or table becomes one line of the
 * result.
 */
using ElveNix.IO;
using ElveNix.Identification.Identifiers;
using System.Linq;
using System;
using System.Collections.Generic;
using System.Text;
using OpenMcdf;
using SharpCompress.Archives;
using ElveNix.Extraction;
using System.Xml.Linq;
using ElveNix.Extraction.Extractors.MSO;

namespace ElveNix.Extraction.Extractors.OOXML {
    public class DOCXExtractor : OOXMLExtractor {

        public const string WORD_DOCUMENT = "word/document.xml";

        public DOCXExtractor(SyncData syncData) : base(syncData) { }

        public override void SetIdentifiedType(IScannedDataBuilder responseBuilder) {
            responseBuilder.SetIdentifiedType(FileNameExtension.Docx);
        }

        public override void ExtractPlainText(IScannedDataBuilder responseBuilder) {
            IArchiveEntry documentEntry = this.entries.FirstOrDefault(e => e.Key == WORD_DOCUMENT);

            if (documentEntry != null) {
                XElement root = GetXElement(documentEntry);

                XNamespace wordNamespace = root.GetNamespaceOfPrefix("w");

                XElement body = root.Element(wordNamespace + "body");
                // Only direct children of the body are read, and all paragraphs are emitted before
                // all tables, so table text lands after paragraph text whatever their order in the
                // document.
                IEnumerable<XElement> paragraphs = body.Elements(wordNamespace + "p");
                IEnumerable<XElement> tables = body.Elements(wordNamespace + "tbl");

                var paraList = new List<string>();
                foreach (XElement paragraph in paragraphs) {
                    string paragraphText = ExtractTextFromParagraph(paragraph);
                    if (!string.IsNullOrEmpty(paragraphText)) {
                        paraList.Add(paragraphText);
                    }
                }

                foreach (XElement table in tables) {
                    string tableText = ExtractTextFromParagraph(table);
                    if (!string.IsNullOrEmpty(tableText)) {
                        paraList.Add(tableText);
                    }
                }

                responseBuilder.SetPlainText(string.Join(Environment.NewLine, paraList));
            }
        }

        /// <summary>
        /// Recurses into any child that has grandchildren; a child with only element children adds
        /// each non-empty child's Value, and a leaf adds its own. For w:p &gt; w:r &gt; w:t 'Hi',
        /// w:t has no element descendants, so 'Hi' is appended; self-closing elements such as w:b
        /// are skipped because IsEmpty is true. Pieces are joined with no separator.
        /// </summary>
        private string ExtractTextFromParagraph(XElement root) {
            StringBuilder stringBuilder = new StringBuilder();

            foreach (XElement childElement in root.Elements()) {
                if (childElement.Descendants().Count() > 0) {
                    if (childElement.Descendants().Descendants().Count() > 0) {
                        stringBuilder.Append(ExtractTextFromParagraph(childElement));
                    } else {
                        foreach (XElement subChildElement in childElement.Elements()) {
                            if (!subChildElement.IsEmpty) {
                                stringBuilder.Append(subChildElement.Value);
                            }
                        }
                    }
                } else {
                    if (!childElement.IsEmpty) {
                        stringBuilder.Append(childElement.Value);
                    }
                }
            }

            return stringBuilder.ToString();
        }
    }
}
