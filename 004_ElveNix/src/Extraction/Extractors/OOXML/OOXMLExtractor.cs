/*
 * Recognises a Word, Excel or PowerPoint package from its zip entries and records its type, plain
 * text and document-property metadata in an IScannedDataBuilder. OOXMLExtractorFactory reads
 * _rels/.rels to find which main part the package points at and returns the matching extractor.
 * Extract on that extractor stores the entry list, records the type and, only when attachment
 * scanning is on, fills in plain text and runs each configured metadata extractor. The base class
 * supplies XML loading, text flattening and property parsing, while subclasses supply the type and
 * the text. The stored entries field is shared state, so the protected helpers only work after
 * Extract has set it.
 */
using System.IO;
using System.Xml;
using System.Xml.Linq;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using SharpCompress.Archives;
using SharpCompress.Common;

using ElveNix.IO;
using ElveNix.Extensions;

namespace ElveNix.Extraction.Extractors.OOXML
{
    /// <summary>
    /// Single entry point that the factory hands out for a recognised package.
    /// </summary>
    public interface IOOXMLExtractor
    {
        void Extract(IScannedDataBuilder responseBuilder, IEnumerable<IArchiveEntry> entries);
    }

    /// <summary>
    /// Template for the per-format extractors: Extract fixes the call order, and subclasses fill in
    /// SetIdentifiedType and ExtractPlainText and may extend ExtractMetaData.
    /// </summary>
    public abstract class OOXMLExtractor : IOOXMLExtractor
    {
        /// <summary>
        /// Entry keys are compared with IArchiveEntry.Key by exact string equality, so these paths
        /// have no leading slash.
        /// </summary>
        public const string OOXML_DOC_PROPS = "docProps/";

        // CustomProperties location keys
        public const string OOXML_CUSTOM_XML_KEY = "custom.xml";
        public const string OOXML_APP_XML_KEY = "app.xml";
        public const string OOXML_CORE_XML_KEY = "core.xml";

        /// <summary>
        /// The full path is used to look the part up in the archive, while the short key alone is
        /// reported as the Location of the extracted property set.
        /// </summary>
        public const string OOXML_CUSTOM_XML = OOXML_DOC_PROPS + OOXML_CUSTOM_XML_KEY;
        public const string OOXML_APP_XML = OOXML_DOC_PROPS + OOXML_APP_XML_KEY;
        public const string OOXML_CORE_XML = OOXML_DOC_PROPS + OOXML_CORE_XML_KEY;

        /// <summary>
        /// Supplies the HasAttachmentScanning switch and the list of configured extractors that
        /// Extract runs.
        /// </summary>
        protected readonly SyncData syncData;

        /// <summary>
        /// Set at the start of each Extract call and read by every helper below. The factory
        /// returns one instance per format for every package, so each call replaces the previous
        /// package's entries.
        /// </summary>
        protected IEnumerable<IArchiveEntry> entries;

        public OOXMLExtractor(SyncData syncData)
        {
            this.syncData = syncData;
        }

        public void Extract(IScannedDataBuilder responseBuilder, IEnumerable<IArchiveEntry> entries)
        {
            this.entries = entries;

            // The type is recorded even when attachment scanning is off; text and metadata are
            // not.
            SetIdentifiedType(responseBuilder);

            if (syncData.HasAttachmentScanning)
            {
                ExtractPlainText(responseBuilder);
                syncData.Extractors.ForEach(e =>
                {
                    ExtractData(responseBuilder, e);
                });
            }
        }

        public abstract void SetIdentifiedType(IScannedDataBuilder responseBuilder);

        public abstract void ExtractPlainText(IScannedDataBuilder responseBuilder);

        /// <summary>
        /// Acts only on scopes located in attachment_content and only for the metadata method; any
        /// other method is ignored. If an extractor lists two attachment_content scopes, its
        /// metadata is extracted and added twice.
        /// </summary>
        public void ExtractData(IScannedDataBuilder responseBuilder, Extractor extractor)
        {
            foreach (var scope in extractor.Scopes)
            {
                if (scope.Location == LocationType.attachment_content)
                {
                    switch (extractor.Method)
                    {
                        case MethodType.metadata:
                            ExtractMetaData(responseBuilder, extractor);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Always adds three property sets (custom, app, core) in that order. A part missing from
        /// the archive gives a null entry, which ExtractProperties turns into an empty list rather
        /// than a skipped set.
        /// </summary>
        public virtual void ExtractMetaData(IScannedDataBuilder responseBuilder, Extractor extractor)
        {
            responseBuilder.AddExtractedData(new MetaDataCustomPropertySet()
            {
                Type = MetaDataBaseType.property_set,
                ExtractorId = extractor.Id,
                Location = OOXML_CUSTOM_XML_KEY,
                CustomProperties = ExtractProperties(entries.FirstOrDefault(e => e.Key == OOXML_CUSTOM_XML)).ToList(),
            });
            responseBuilder.AddExtractedData(new MetaDataCustomPropertySet()
            {
                Type = MetaDataBaseType.property_set,
                ExtractorId = extractor.Id,
                Location = OOXML_APP_XML_KEY,
                CustomProperties = ExtractProperties(entries.FirstOrDefault(e => e.Key == OOXML_APP_XML)).ToList(),
            });
            responseBuilder.AddExtractedData(new MetaDataCustomPropertySet()
            {
                Type = MetaDataBaseType.property_set,
                ExtractorId = extractor.Id,
                Location = OOXML_CORE_XML_KEY,
                CustomProperties = ExtractProperties(entries.FirstOrDefault(e => e.Key == OOXML_CORE_XML)).ToList(),
            });
        }

        /// <summary>
        /// Copies the whole entry into a pooled memory stream named after the entry key, parses it
        /// into an XElement, and disposes both streams before returning.
        /// </summary>
        protected XElement GetXElement(IArchiveEntry entry)
        {
            using (MemoryStream fileStream = StreamManagerSingleton.Instance.GetStream("XFileExtractor." + entry.Key))
            using (Stream entryStream = entry.OpenEntryStream())
            {
                entryStream.CopyTo(fileStream);
                return fileStream.ToXElement();
            }
        }

        /// <summary>
        /// Flattens an element's text into lines, choosing per child by depth. A childless child
        /// adds its own value. A child whose children are all leaves adds each non-empty child's
        /// value on its own line. A deeper child is recursed into. Example: in
        /// &lt;p&gt;&lt;r&gt;&lt;t&gt;Hi&lt;/t&gt;&lt;/r&gt;&lt;/p&gt;, p has the grandchild t, so
        /// the method recurses into p; there r has children but no grandchildren, so "Hi" is
        /// appended as one line. IsEmpty skips only self-closing elements.
        /// </summary>
        protected string ExtractStringFromXElement(XElement rootElement)
        {
            StringBuilder stringBuilder = new StringBuilder();
            foreach (var element in rootElement.Elements())
            {
                // If any sub-elements found, extract them recursively
                if (element.Descendants().Any())
                {
                    // True only when the child has grandchildren, since it asks whether any
                    // descendant has descendants of its own.
                    if (element.Descendants().Descendants().Any())
                    {
                        stringBuilder.Append(ExtractStringFromXElement(element));
                    }
                    else
                    {
                        foreach (var e in element.Elements())
                        {
                            if (!e.IsEmpty)
                            {
                                stringBuilder.AppendLine(e.Value);
                            }
                        }
                    }
                }
                else
                {
                    // Otherwise, covert element to string
                    if (!element.IsEmpty)
                    {
                        stringBuilder.AppendLine(element.Value);
                    }
                }
            }
            return stringBuilder.ToString();
        }

        /// <summary>
        /// Lazy iterator: nothing is read from the archive until the caller enumerates it, which
        /// ExtractMetaData does with ToList. A null entry or a null root yields no properties.
        /// </summary>
        protected IEnumerable<CustomProperty> ExtractProperties(IArchiveEntry entry)
        {
            if (entry != null)
            {
                XElement rootElement = GetXElement(entry);
                if (rootElement != null)
                {
                    var elements = rootElement.Elements();
                    foreach (var element in elements)
                    {
                        // The part's key decides the parsing rule; it is the same for every
                        // element, and any other part yields nothing.
                        switch (entry.Key)
                        {
                            case OOXML_CUSTOM_XML:
                                // In custom.xml, each property element carries its name as an
                                // attribute, and its value sits in its first child element.
                                // Properties with an empty value are dropped.
                                if (element.Attribute("name") != null)
                                {
                                    string name = element.Attribute("name").Value;
                                    XElement valueElem = element.Elements().FirstOrDefault();
                                    if ((valueElem != null) && !string.IsNullOrEmpty(valueElem.Value))
                                    {
                                        yield return new CustomProperty { Name = name, Value = valueElem.Value };
                                    }
                                }
                                break;
                            case OOXML_CORE_XML:
                            case OOXML_APP_XML:
                                // In core.xml and app.xml, only leaf elements become properties,
                                // named by local name without prefix, so
                                // <dc:creator>Ann</dc:creator> gives Name "creator". Nested
                                // elements and blank values are skipped.
                                if (!element.HasElements)
                                {
                                    string name = element.Name.LocalName;
                                    string value = element.Value;

                                    if (!string.IsNullOrWhiteSpace(name) && !string.IsNullOrWhiteSpace(value))
                                    {
                                        yield return new CustomProperty { Name = name, Value = value };
                                    }
                                }
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
        }
    }

    public interface IOOXMLExtractorFactory
    {
        IOOXMLExtractor GetOOXMLExtractor(string target);
        IOOXMLExtractor GetOOXMLExtractor(IEnumerable<IArchiveEntry> entries);
    }

    /// <summary>
    /// Maps each format's main-part path to one extractor instance, created once per factory and
    /// reused for every package.
    /// </summary>
    public class OOXMLExtractorFactory : IOOXMLExtractorFactory
    {
        /// <summary>
        /// Package-level relationships part that names the main document part.
        /// </summary>
        public const string OOXML_RELS_KEY = "_rels/.rels";
        public const string WORD_TARGET = "word/document.xml";
        public const string EXCEL_TARGET = "xl/workbook.xml";
        public const string POWERPOINT_TARGET = "ppt/presentation.xml";

        private readonly Dictionary<string, IOOXMLExtractor> extractors;

        public OOXMLExtractorFactory(SyncData syncData)
        {
            extractors = new Dictionary<string, IOOXMLExtractor>
            {
                { WORD_TARGET, new DOCXExtractor(syncData) },
                { EXCEL_TARGET, new XLSXExtractor(syncData) },
                { POWERPOINT_TARGET, new PPTXExtractor(syncData) },
            };
        }

        /// <summary>
        /// Returns null for an unknown target, including the empty string, so callers must handle
        /// an unrecognised package.
        /// </summary>
        public IOOXMLExtractor GetOOXMLExtractor(string target)
        {
            if (extractors.ContainsKey(target))
            {
                return extractors[target];
            }
            return null;
        }

        /// <summary>
        /// Reads the package relationships and returns the extractor for the first Relationship
        /// whose Target equals one of the three main-part paths. With no rels part or no match,
        /// target stays empty and the lookup returns null.
        /// </summary>
        public IOOXMLExtractor GetOOXMLExtractor(IEnumerable<IArchiveEntry> entries)
        {
            string target = string.Empty;
            var relsEntry = entries.Where(e => e.Key == OOXML_RELS_KEY).FirstOrDefault();
            if (relsEntry != null)
            {
                using (MemoryStream fileStream = StreamManagerSingleton.Instance.GetStream("OOXMLFileExtractor." + relsEntry.Key))
                using (var entryStream = relsEntry.OpenEntryStream())
                {
                    entryStream.CopyTo(fileStream);
                    var xmlDocument = fileStream.ToXmlDocument();
                    // local-name() matches the element whatever its namespace. Target must equal
                    // one of the three paths exactly.
                    XmlNode relationshipNode = xmlDocument.SelectSingleNode("//*[local-name()='Relationship'][@Target='" + POWERPOINT_TARGET +
                        "' or @Target='" + WORD_TARGET + "' or @Target='" + EXCEL_TARGET +"']");
                    if (relationshipNode != null)
                    {
                        target = relationshipNode.Attributes["Target"].Value;
                    }
                }
            }
            return GetOOXMLExtractor(target);
        }
    }
}
