/*
 * Keeps a PDF metadata stream holding an XMP packet, and can rebuild that packet from the document
 * information. The stream can be read or replaced whole as UTF-8 text through Metadata, or
 * regenerated by OrderContext. OrderContext loads whatever packet the stream already holds and
 * wraps it in, or creates, the x:xmpmeta and rdf:RDF containers. It then finds or creates one
 * rdf:Description each for the Dublin Core, PDF and XMP fields. When AppendPdfaSchema is set it
 * also writes the PDF/A identification and extension schemas, either by updating an existing
 * extension description or by inserting a formatted raw template. The private helpers look nodes
 * up before adding them, so running OrderContext over its own output rewrites those entries in
 * place.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Xml;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf
{
    public class PdfXmpMetadata
    {
        /// <summary>
        /// Raw XML added when no PDF/A extension description exists yet: the first description
        /// declares extension schemas for the pdf, xmpMM and pdfaid prefixes, and the second
        /// carries the identification values. String.Format fills {0} with the part and {1} with
        /// the conformance, so the text must hold no other braces.
        /// </summary>
        private const string PdfaExtensionTemplate = "<rdf:Description rdf:about=\"\"\r\n    xmlns:pdfaExtension=\"http://www.aiim.org/pdfa/ns/extension/\"    xmlns:pdfaSchema=\"http://www.aiim.org/pdfa/ns/schema#\"    xmlns:pdfaProperty=\"http://www.aiim.org/pdfa/ns/property#\">\r\n<pdfaExtension:schemas>\r\n   <rdf:Bag>\r\n      <rdf:li rdf:parseType=\"Resource\">\r\n         <pdfaSchema:namespaceURI>http://ns.adobe.com/pdf/1.3/</pdfaSchema:namespaceURI>\r\n         <pdfaSchema:prefix>pdf</pdfaSchema:prefix>\r\n         <pdfaSchema:schema>Adobe PDF Schema</pdfaSchema:schema>\r\n         <pdfaSchema:property>\r\n            <rdf:Seq>\r\n               <rdf:li rdf:parseType=\"Resource\">\r\n                  <pdfaProperty:category>internal</pdfaProperty:category>\r\n                  <pdfaProperty:description>A name object indicating whether the document has been modified to include trapping information</pdfaProperty:description>\r\n                  <pdfaProperty:name>Trapped</pdfaProperty:name>\r\n                  <pdfaProperty:valueType>Text</pdfaProperty:valueType>\r\n               </rdf:li>\r\n            </rdf:Seq>\r\n         </pdfaSchema:property>\r\n      </rdf:li>\r\n      <rdf:li rdf:parseType=\"Resource\">\r\n         <pdfaSchema:namespaceURI>http://ns.adobe.com/xap/1.0/mm/</pdfaSchema:namespaceURI>\r\n         <pdfaSchema:prefix>xmpMM</pdfaSchema:prefix>\r\n         <pdfaSchema:schema>XMP Media Management Schema</pdfaSchema:schema>\r\n         <pdfaSchema:property>\r\n            <rdf:Seq>\r\n               <rdf:li rdf:parseType=\"Resource\">\r\n                  <pdfaProperty:category>internal</pdfaProperty:category>\r\n                  <pdfaProperty:description>UUID based identifier for specific incarnation of a document</pdfaProperty:description>\r\n                  <pdfaProperty:name>InstanceID</pdfaProperty:name>\r\n                  <pdfaProperty:valueType>URI</pdfaProperty:valueType>\r\n               </rdf:li>\r\n            </rdf:Seq>\r\n         </pdfaSchema:property>\r\n      </rdf:li>\r\n      <rdf:li rdf:parseType=\"Resource\">\r\n         <pdfaSchema:namespaceURI>http://www.aiim.org/pdfa/ns/id/</pdfaSchema:namespaceURI>\r\n         <pdfaSchema:prefix>pdfaid</pdfaSchema:prefix>\r\n         <pdfaSchema:schema>PDF/A ID Schema</pdfaSchema:schema>\r\n         <pdfaSchema:property>\r\n            <rdf:Seq>\r\n               <rdf:li rdf:parseType=\"Resource\">\r\n                  <pdfaProperty:category>internal</pdfaProperty:category>\r\n                  <pdfaProperty:description>Part of PDF/A standard</pdfaProperty:description>\r\n                  <pdfaProperty:name>part</pdfaProperty:name>\r\n                  <pdfaProperty:valueType>Integer</pdfaProperty:valueType>\r\n               </rdf:li>\r\n               <rdf:li rdf:parseType=\"Resource\">\r\n                  <pdfaProperty:category>internal</pdfaProperty:category>\r\n                  <pdfaProperty:description>Amendment of PDF/A standard</pdfaProperty:description>\r\n                  <pdfaProperty:name>amd</pdfaProperty:name>\r\n                  <pdfaProperty:valueType>Text</pdfaProperty:valueType>\r\n               </rdf:li>\r\n               <rdf:li rdf:parseType=\"Resource\">\r\n                  <pdfaProperty:category>internal</pdfaProperty:category>\r\n                  <pdfaProperty:description>Conformance level of PDF/A standard</pdfaProperty:description>\r\n                  <pdfaProperty:name>conformance</pdfaProperty:name>\r\n                  <pdfaProperty:valueType>Text</pdfaProperty:valueType>\r\n               </rdf:li>\r\n            </rdf:Seq>\r\n         </pdfaSchema:property>\r\n      </rdf:li>\r\n   </rdf:Bag>\r\n</pdfaExtension:schemas>\r\n</rdf:Description>\r\n<rdf:Description rdf:about=\"\" xmlns:pdfaid=\"http://www.aiim.org/pdfa/ns/id/\">\r\n    <pdfaid:part>{0}</pdfaid:part>\r\n    <pdfaid:conformance>{1}</pdfaid:conformance>\r\n</rdf:Description>\r\n";

        /// <summary>
        /// The metadata stream this object reads and rewrites; its InternalStream holds the bytes
        /// that both Metadata and OrderContext replace.
        /// </summary>
        private PdfCosStream m_Stream;
        /// <summary>
        /// When true, OrderContext adds or refreshes the PDF/A blocks; it starts false, so plain
        /// XMP is written unless a caller turns it on.
        /// </summary>
        private bool m_AppendPdfaSchema;
        /// <summary>
        /// Value written to pdfaid:part, both into the template and into an existing extension
        /// description.
        /// </summary>
        private string m_ConformanceLevelPart;
        /// <summary>
        /// Value written to pdfaid:conformance, in the same two places as the part.
        /// </summary>
        private string m_ConformanceLevelConformance;

        /// <summary>
        /// Builds an empty metadata stream marked with the Metadata type and XML subtype, backed by
        /// a block stream so that the Metadata getter can read it back.
        /// </summary>
        public PdfXmpMetadata()
        {
            m_Stream = new PdfCosStream();
            m_Stream[PdfNames.Type] = PdfNames.Metadata;
            m_Stream[PdfNames.Subtype] = PdfNames.XML;
            m_Stream.InternalStream = new PdfBlockStream();
            // Defaults used when the PDF/A schema is enabled without setting a level: part 1 with
            // conformance B, so the template renders <pdfaid:part>1</pdfaid:part> and
            // <pdfaid:conformance>B</pdfaid:conformance>.
            m_ConformanceLevelPart = "1";
            m_ConformanceLevelConformance = "B";
        }

        /// <summary>
        /// Wraps a stream that already exists, keeping its dictionary and contents; the two
        /// conformance fields are not assigned here and stay null until set.
        /// </summary>
        internal PdfXmpMetadata(PdfCosStream stream)
        {
            m_Stream = stream;
        }

        /// <summary>
        /// Returns the same stream instance, so changes made through Metadata or OrderContext show
        /// up in it.
        /// </summary>
        internal PdfCosStream Stream
        {
            get
            {
                return m_Stream;
            }
        }

        internal bool AppendPdfaSchema
        {
            get
            {
                return m_AppendPdfaSchema;
            }
            set
            {
                m_AppendPdfaSchema = value;
            }
        }

        internal string ConformanceLevelPart
        {
            get
            {
                return m_ConformanceLevelPart;
            }
            set
            {
                m_ConformanceLevelPart = value;
            }
        }

        internal string ConformanceLevelConformance
        {
            get
            {
                return m_ConformanceLevelConformance;
            }
            set
            {
                m_ConformanceLevelConformance = value;
            }
        }
        
        /// <summary>
        /// Reads decode the stream bytes as UTF-8; writes replace the whole body with the UTF-8
        /// bytes of the new value.
        /// </summary>
        public String Metadata
        {
            get
            {
                // Takes the bytes from DecodedStream rather than InternalStream, then converts all
                // of them; a stream with no bytes yields an empty string.
                PdfBlockStream blockStream = m_Stream.DecodedStream as PdfBlockStream;
                byte[] buffer = blockStream.ToArray();
                String metadata = Encoding.UTF8.GetString(buffer, 0, buffer.Length);
                return metadata;
            }

            set
            {
                if (value == null)
                {
                    // Null is stored as an empty string, which leaves the stream with zero bytes;
                    // OrderContext then skips parsing and builds a new packet.
                    value = "";
                }

                byte[] bytes = Encoding.UTF8.GetBytes(value);
                // Removes any filter entry because the bytes written next are plain. SetLength(0)
                // then truncates the old body, so no tail of a longer earlier packet survives.
                m_Stream[PdfNames.Filter] = null;
                m_Stream.InternalStream.SetLength(0);
                m_Stream.InternalStream.Write(bytes, 0, bytes.Length);
            }
        }

        /// <summary>
        /// Merges the information fields into the existing packet, or builds one, then reserializes
        /// the whole stream. Without information the packet's own values are kept. Any failure is
        /// swallowed, which can leave the stream truncated or partly written.
        /// </summary>
        internal void OrderContext(PdfDocumentInformation documentInformation)
        {
            // root ends up holding the xmpmeta document, while metadataDocument receives whatever
            // the stream contains. metadataDocument is set to null once its root has been taken
            // over, which tells the wrapping step below whether anything is left to adopt.
            XmlDocument root = new XmlDocument();
            XmlDocument metadataDocument = new XmlDocument();
            try
            {
                XmlNameCache nameCache = new XmlNameCache();
                // An empty stream is not parsed, so a freshly constructed object goes straight to
                // building a new packet.
                if  (m_Stream.InternalStream.Length > 0)
                {
                    metadataDocument.Load(m_Stream.DecodedStream);
                    // A packet whose root is already x:xmpmeta is used as it is. Any other root,
                    // such as a bare rdf:RDF, stays in metadataDocument so it can be wrapped
                    // below.
                    if (metadataDocument.Root != null && metadataDocument.Root.Name.LocalName == "xmpmeta")
                    {
                        root = metadataDocument;
                        metadataDocument = null;
                    }
                }

                // There is no root here either because the stream was empty or because the loaded
                // root was not xmpmeta. A new x:xmpmeta element declaring adobe:ns:meta/ is
                // created, and the loaded root, if any, becomes its first child.
                if (root.Root == null)
                {
                    root.Root = new XmlNode(nameCache.GetName("x:xmpmeta"));
                    root.Root.Attributes = new Dictionary<XmlName, string>();
                    root.Root.Attributes[nameCache.GetName("xmlns:x")] = "adobe:ns:meta/";
                    root.Root.XmlNamespace = nameCache.GetName("xmlns:x");
                    if (metadataDocument != null && metadataDocument.Root != null)
                    {
                        root.Root.ChildNodes.Add(metadataDocument.Root);
                        metadataDocument.Root.ParentNode = root.Root;
                        metadataDocument = null;
                    }
                }

                XmlNode xmlMetadata = root.Root;
                // Finds the rdf:RDF container under xmpmeta and creates one with the RDF namespace
                // declaration when it is missing; the three descriptions below hang from it.
                XmlNode rdfDescription = xmlMetadata.SelectSingleNode("rdf:RDF");
                if (rdfDescription == null)
                {
                    rdfDescription = new XmlNode(nameCache.GetName("rdf:RDF"));
                    rdfDescription.Attributes = new Dictionary<XmlName, string>();
                    rdfDescription.Attributes[nameCache.GetName("xmlns:rdf")] = "http://www.w3.org/1999/02/22-rdf-syntax-ns#";
                    rdfDescription.XmlNamespace = nameCache.GetName("xmlns:rdf");
                    root.Root.ChildNodes.Add(rdfDescription);
                    rdfDescription.ParentNode = root.Root;
                }

                // Each lookup passes the namespace declaration that a newly created description
                // would carry, so the Dublin Core, PDF and XMP descriptions are looked up
                // separately even though all are named rdf:Description.
                XmlNode documentInformationDescription = rdfDescription.SelectSingleNode("rdf:Description", "xmlns:dc");
                if (documentInformationDescription == null)
                {
                    // A new Dublin Core description gets an empty rdf:about and the dc namespace.
                    // dc:format is added only here, so an existing description keeps whatever
                    // format it already had.
                    documentInformationDescription = new XmlNode(nameCache.GetName("rdf:Description"));
                    documentInformationDescription.Attributes = new Dictionary<XmlName, string>();
                    documentInformationDescription.Attributes[nameCache.GetName("rdf:about")] = "";
                    documentInformationDescription.Attributes[nameCache.GetName("xmlns:dc")] = "http://purl.org/dc/elements/1.1/";
                    rdfDescription.ChildNodes.Add(documentInformationDescription);
                    documentInformationDescription.ParentNode = rdfDescription;

                    // Document format is declared in XMP.
                    XmlNode d_Format = new XmlNode(nameCache.GetName("dc:format"));
                    d_Format.Content = "application/pdf";
                    documentInformationDescription.ChildNodes.Add(d_Format);
                    d_Format.ParentNode = documentInformationDescription;                   
                }

                // Without document information the existing field values are left untouched; only
                // missing containers have been added.
                if (documentInformation != null) UpdateDublinCoreDescription(documentInformationDescription, nameCache, documentInformation);

                // Same find-or-create step for the description carrying the pdf namespace, which
                // receives Keywords and Producer.
                XmlNode adobePdfDescription = rdfDescription.SelectSingleNode("rdf:Description", "xmlns:pdf");
                if (adobePdfDescription == null)
                {
                    adobePdfDescription = new XmlNode(nameCache.GetName("rdf:Description"));
                    adobePdfDescription.Attributes = new Dictionary<XmlName, string>();
                    adobePdfDescription.Attributes[nameCache.GetName("rdf:about")] = "";
                    adobePdfDescription.Attributes[nameCache.GetName("xmlns:pdf")] = "http://ns.adobe.com/pdf/1.3/";
                    rdfDescription.ChildNodes.Add(adobePdfDescription);
                    adobePdfDescription.ParentNode = rdfDescription;
                }

                if (documentInformation != null) UpdatePdfDescription(adobePdfDescription, nameCache, documentInformation);

                // Same again for the xmp namespace, which receives the creator tool and the two
                // dates.
                XmlNode xmpDescription = rdfDescription.SelectSingleNode("rdf:Description", "xmlns:xmp");
                if (xmpDescription == null)
                {
                    xmpDescription = new XmlNode(nameCache.GetName("rdf:Description"));
                    xmpDescription.Attributes = new Dictionary<XmlName, string>();
                    xmpDescription.Attributes[nameCache.GetName("rdf:about")] = "";
                    xmpDescription.Attributes[nameCache.GetName("xmlns:xmp")] = "http://ns.adobe.com/xap/1.0/";
                    rdfDescription.ChildNodes.Add(xmpDescription);
                    xmpDescription.ParentNode = rdfDescription;
                }

                if (documentInformation != null) UpdateXmpDescription(xmpDescription, nameCache, documentInformation);

                // PDF/A identification takes one of two paths: update an existing extension
                // description in place, or append the formatted template.
                if (m_AppendPdfaSchema == true)
                {
                    XmlNode pdfaExtensionDescription = rdfDescription.SelectSingleNode("rdf:Description", "xmlns:pdfaExtension");
                    if (pdfaExtensionDescription != null)
                    {
                        XmlNode pdfaidDescription = rdfDescription.SelectSingleNode("rdf:Description", "xmlns:pdfaid");
                        // A separate pdfaid description is removed because UpdatePdfaDescription
                        // writes part and conformance into the extension description itself. The
                        // inequality stops the node from being removed when a single description
                        // carries both declarations.
                        if (pdfaidDescription != null && pdfaidDescription != pdfaExtensionDescription)
                        {
                            rdfDescription.ChildNodes.Remove(pdfaidDescription);
                        }

                        UpdatePdfaDescription(pdfaExtensionDescription, nameCache);                       
                    }
                    else
                    {
                        // No extension description exists, so the template is formatted with the
                        // current levels and appended to rdf:RDF as a raw node.
                        string pdfaDescriptionString = PdfXmpMetadata.PdfaExtensionTemplate;
                        string pdfaidNameSpaceString = String.Format(pdfaDescriptionString, ConformanceLevelPart, ConformanceLevelConformance);
                        pdfaExtensionDescription = new XmlRawNode(pdfaidNameSpaceString);
                        rdfDescription.ChildNodes.Add(pdfaExtensionDescription);
                        pdfaExtensionDescription.ParentNode = rdfDescription;
                    }
                }

                // From here the stream is rewritten: the filter is cleared and the body truncated,
                // as in the Metadata setter, then the xpacket header is written ahead of the XML.
                m_Stream[PdfNames.Filter] = null;
                m_Stream.InternalStream.SetLength(0);
                PdfSyntaxWriter.WriteText(m_Stream.InternalStream, "<?xpacket begin=\"\" id=\"W5M0MpCehiHzreSzNTczkc9d\"?>\r\n");

                // The XML declaration is omitted because the xpacket processing instruction
                // already opens the stream. Character checking is off so the writer does not throw
                // on characters that XML forbids but that came from the loaded packet or the
                // document values.
                var settings = new System.Xml.XmlWriterSettings();
                settings.Encoding = Encoding.UTF8;
                settings.Indent = true;
                settings.CheckCharacters = false;
                settings.OmitXmlDeclaration = true;
                var xml = System.Xml.XmlWriter.Create(m_Stream.InternalStream, settings);
                
                // Flush pushes the writer's buffered output into InternalStream before the trailer
                // is written directly to the same stream; without it the trailer could land ahead
                // of the XML.
                root.Root.Save(xml);
                xml.Flush();

                // Closes the packet; end="w" marks it as writable in place.
                PdfSyntaxWriter.WriteText(m_Stream.InternalStream, "\r\n<?xpacket end=\"w\"?>");
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes title, description, subject and creator into the Dublin Core description. Each
        /// element it touches has its children cleared and rebuilt, so a second run replaces values
        /// rather than adding a second language entry or list item.
        /// </summary>
        private void UpdateDublinCoreDescription(XmlNode node, XmlNameCache nameCache, PdfDocumentInformation documentInformation)
        {
            XmlNode documentInformationDescription = node;
            XmlNode titleWindow = documentInformationDescription.SelectSingleNode("dc:title");
            if (titleWindow == null)
            {
                titleWindow = new XmlNode(nameCache.GetName("dc:title"));
                node.ChildNodes.Add(titleWindow);
                titleWindow.ParentNode = node;
            }
            titleWindow.ChildNodes.Clear();

            // Title and description are language alternatives (rdf:Alt) holding a single entry
            // tagged x-default.
            XmlNode windowTitle = new XmlNode(nameCache.GetName("rdf:Alt"));
            titleWindow.ChildNodes.Add(windowTitle);
            windowTitle.ParentNode = titleWindow;

            XmlNode titleLine = new XmlNode(nameCache.GetName("rdf:li"));
            windowTitle.ChildNodes.Add(titleLine);
            titleLine.ParentNode = windowTitle;
            titleLine.Attributes = new Dictionary<XmlName, string>();
            titleLine.Attributes[nameCache.GetName("xml:lang")] = "x-default";
            titleLine.Content = documentInformation.Title;

            XmlNode descriptionWindow = documentInformationDescription.SelectSingleNode("dc:description");
            if (descriptionWindow == null)
            {
                descriptionWindow = new XmlNode(nameCache.GetName("dc:description"));
                node.ChildNodes.Add(descriptionWindow);
                descriptionWindow.ParentNode = node;
            }
            descriptionWindow.ChildNodes.Clear();

            XmlNode descriptionWindowTitle = new XmlNode(nameCache.GetName("rdf:Alt"));
            descriptionWindow.ChildNodes.Add(descriptionWindowTitle);
            descriptionWindowTitle.ParentNode = descriptionWindow;

            XmlNode titleSubjectLine = new XmlNode(nameCache.GetName("rdf:li"));
            descriptionWindowTitle.ChildNodes.Add(titleSubjectLine);
            titleSubjectLine.ParentNode = descriptionWindowTitle;
            titleSubjectLine.Attributes = new Dictionary<XmlName, string>();
            titleSubjectLine.Attributes[nameCache.GetName("xml:lang")] = "x-default";
            titleSubjectLine.Content = documentInformation.Subject;                        

            // dc:subject is only rebuilt when there are keywords; with an empty keyword string,
            // any subject bag from a loaded packet is left as it was.
            if (documentInformation.Keywords.Length > 0)
            {
                XmlNode descriptionSubjectWindow = documentInformationDescription.SelectSingleNode("dc:subject");
                if (descriptionSubjectWindow == null)
                {
                    descriptionSubjectWindow = new XmlNode(nameCache.GetName("dc:subject"));
                    node.ChildNodes.Add(descriptionSubjectWindow);
                    descriptionSubjectWindow.ParentNode = node;
                }
                descriptionSubjectWindow.ChildNodes.Clear();

                XmlNode subjectBag = new XmlNode(nameCache.GetName("rdf:Bag"));
                descriptionSubjectWindow.ChildNodes.Add(subjectBag);
                subjectBag.ParentNode = descriptionSubjectWindow;

                // Both commas and semicolons separate keywords, and each piece is trimmed: "pdf,
                // xmp;report" gives three list items pdf, xmp and report, while "a,,b" also yields
                // an empty item between a and b.
                String[] keywords = documentInformation.Keywords.Split(new char[] { ',', ';' });

                for (int i = 0; i < keywords.Length; ++i)
                {
                    titleLine = new XmlNode(nameCache.GetName("rdf:li"));
                    subjectBag.ChildNodes.Add(titleLine);
                    titleLine.ParentNode = subjectBag;
                    titleLine.Content = keywords[i].Trim();
                }
            }

            XmlNode creatorWindow = documentInformationDescription.SelectSingleNode("dc:creator");
            if (creatorWindow == null)
            {
                creatorWindow = new XmlNode(nameCache.GetName("dc:creator"));
                node.ChildNodes.Add(creatorWindow);
                creatorWindow.ParentNode = node;
            }
            creatorWindow.ChildNodes.Clear();

            // The author goes into an ordered rdf:Seq as its only entry; the string is not split,
            // so several names in one Author value stay one item.
            XmlNode creatorTitle = new XmlNode(nameCache.GetName("rdf:Seq"));
            creatorWindow.ChildNodes.Add(creatorTitle);
            creatorTitle.ParentNode = creatorWindow;

            XmlNode dcTitle = new XmlNode(nameCache.GetName("rdf:li"));
            creatorTitle.ChildNodes.Add(dcTitle);
            dcTitle.ParentNode = creatorTitle;
            dcTitle.Content = documentInformation.Author;
        }

        /// <summary>
        /// Stores the keyword string as one unsplit value in pdf:Keywords, unlike dc:subject, and
        /// sets pdf:Producer. Existing elements are reused and only their content is replaced.
        /// </summary>
        private void UpdatePdfDescription(XmlNode node, XmlNameCache nameCache, PdfDocumentInformation documentInformation)
        {
            XmlNode pdfDescription = node;
            XmlNode keywordsWindow = pdfDescription.SelectSingleNode("pdf:Keywords");
            if (keywordsWindow == null)
            {
                keywordsWindow = new XmlNode(nameCache.GetName("pdf:Keywords"));
                node.ChildNodes.Add(keywordsWindow);
                keywordsWindow.ParentNode = node;
            }
            keywordsWindow.Content = documentInformation.Keywords;

            XmlNode producerWindow = pdfDescription.SelectSingleNode("pdf:Producer");
            if (producerWindow == null)
            {
                producerWindow = new XmlNode(nameCache.GetName("pdf:Producer"));
                node.ChildNodes.Add(producerWindow);
                producerWindow.ParentNode = node;
            }
            producerWindow.Content = documentInformation.Producer;
        }

        /// <summary>
        /// Sets the creator tool and converts both dates through PdfStringHelper.ToXmpDate, reusing
        /// each element when it is already present.
        /// </summary>
        private void UpdateXmpDescription(XmlNode node, XmlNameCache nameCache, PdfDocumentInformation documentInformation)
        {
            XmlNode xmpDescription = node;

            XmlNode creatorWindow = xmpDescription.SelectSingleNode("xmp:CreatorTool");
            if (creatorWindow == null)
            {
                creatorWindow = new XmlNode(nameCache.GetName("xmp:CreatorTool"));
                node.ChildNodes.Add(creatorWindow);
                creatorWindow.ParentNode = node;
            }
            creatorWindow.Content = documentInformation.Creator;

            XmlNode createDateWindow = xmpDescription.SelectSingleNode("xmp:CreateDate");
            if (createDateWindow == null)
            {
                createDateWindow = new XmlNode(nameCache.GetName("xmp:CreateDate"));
                node.ChildNodes.Add(createDateWindow);
                createDateWindow.ParentNode = node;
            }
            createDateWindow.Content = PdfStringHelper.ToXmpDate(documentInformation.CreationDate);

            XmlNode modifyDateWindow = xmpDescription.SelectSingleNode("xmp:ModifyDate");
            if (modifyDateWindow == null)
            {
                modifyDateWindow = new XmlNode(nameCache.GetName("xmp:ModifyDate"));
                node.ChildNodes.Add(modifyDateWindow);
                modifyDateWindow.ParentNode = node;
            }
            modifyDateWindow.Content = PdfStringHelper.ToXmpDate(documentInformation.ModifyDate);
        }

        /// <summary>
        /// Brings an existing extension description up to date: it ensures the three namespace
        /// declarations, sets part and conformance from the fields, then refreshes the schema
        /// entries under pdfaExtension:schemas.
        /// </summary>
        private void UpdatePdfaDescription(XmlNode node, XmlNameCache nameCache)
        {
            SetNamespace(node, "pdfaid", "http://www.aiim.org/pdfa/ns/id/", nameCache);
            SetNamespace(node, "pdfaSchema", "http://www.aiim.org/pdfa/ns/schema#", nameCache);
            SetNamespace(node, "pdfaProperty", "http://www.aiim.org/pdfa/ns/property#", nameCache);

            SetChildContent(node, "pdfaid:part", m_ConformanceLevelPart, nameCache);
            SetChildContent(node, "pdfaid:conformance", m_ConformanceLevelConformance, nameCache);

            UpdateExtensionSchemas(GetOrAddChild(node, "pdfaExtension:schemas", nameCache), nameCache);
        }
        
        /// <summary>
        /// Whether the declaration is missing or holds another URI, the attribute ends up equal to
        /// namespaceUri; a matching value is left alone.
        /// </summary>
        private void SetNamespace(XmlNode node, String prefix, String namespaceUri, XmlNameCache nameCache)
        {
            XmlName xmlnsPdfaidWindow = nameCache.GetName("xmlns:" + prefix);
            if (node.Attributes.ContainsKey(xmlnsPdfaidWindow) == true)
            {
                String xmlnsPdfaidString = node.Attributes[xmlnsPdfaidWindow];
                if (xmlnsPdfaidString != namespaceUri)
                {
                    node.Attributes[xmlnsPdfaidWindow] = namespaceUri;
                }
            }
            else
            {
                node.Attributes[xmlnsPdfaidWindow] = namespaceUri;
            }
        }

        /// <summary>
        /// Returns the first child with the given name, or appends a new empty element when there
        /// is none, so callers can chain lookups down a path that may be partly missing.
        /// </summary>
        private XmlNode GetOrAddChild(XmlNode node, String name, XmlNameCache nameCache)
        {
            XmlNode cropSchemas = node;
            XmlNode windowSchemas = cropSchemas.SelectSingleNode(name);
            if (windowSchemas == null)
            {
                windowSchemas = new XmlNode(nameCache.GetName(name));
                node.ChildNodes.Add(windowSchemas);
            }

            return windowSchemas;
        }

        /// <summary>
        /// Overwrites the content of the named child, creating the child first when it is absent.
        /// </summary>
        private XmlNode SetChildContent(XmlNode node, String name, String content, XmlNameCache nameCache)
        {
            XmlNode windowDescription = GetOrAddChild(node, name, nameCache);
            windowDescription.Content = content;

            return windowDescription;
        }

        /// <summary>
        /// Keeps one bag entry for each of the three schemas, refreshed in the order pdf, xmpMM,
        /// pdfaid; bag entries for any other schema are not touched.
        /// </summary>
        private void UpdateExtensionSchemas(XmlNode node, XmlNameCache nameCache) 
        {
            XmlNode windowBag = GetOrAddChild(node, "rdf:Bag", nameCache);

            UpdatePdfSchemaEntry(windowBag.ChildNodes, nameCache);
            UpdateXmpMediaManagementSchemaEntry(windowBag.ChildNodes, nameCache);
            UpdatePdfaIdSchemaEntry(windowBag.ChildNodes, nameCache);
        }

        /// <summary>
        /// Identifies the entry by its namespace URI, rewrites prefix and schema name, then makes
        /// sure the Trapped property is described under pdfaSchema:property/rdf:Seq.
        /// </summary>
        private void UpdatePdfSchemaEntry(List<XmlNode> items, XmlNameCache nameCache)
        {
            XmlNode rdfLi = FindOrAddListItem(items, "pdfaSchema:namespaceURI", "http://ns.adobe.com/pdf/1.3/", nameCache);

            SetChildContent(rdfLi, "pdfaSchema:namespaceURI", "http://ns.adobe.com/pdf/1.3/", nameCache);
            SetChildContent(rdfLi, "pdfaSchema:prefix", "pdf", nameCache);
            SetChildContent(rdfLi, "pdfaSchema:schema", "Adobe PDF Schema", nameCache);

            XmlNode propertyWindow = GetOrAddChild(rdfLi, "pdfaSchema:property", nameCache);
            XmlNode propertyWindowRdfSeq = GetOrAddChild(propertyWindow, "rdf:Seq", nameCache);

            UpdatePropertyEntry(propertyWindowRdfSeq.ChildNodes, "Trapped", "internal", "A name object indicating whether the document has been modified to include trapping information", "Text", nameCache);
        }

        /// <summary>
        /// Same pattern for the media management schema, which describes only InstanceID.
        /// </summary>
        private void UpdateXmpMediaManagementSchemaEntry(List<XmlNode> items, XmlNameCache nameCache)
        {
            XmlNode rdfLi = FindOrAddListItem(items, "pdfaSchema:namespaceURI", "http://ns.adobe.com/xap/1.0/mm/", nameCache);

            SetChildContent(rdfLi, "pdfaSchema:namespaceURI", "http://ns.adobe.com/xap/1.0/mm/", nameCache);
            SetChildContent(rdfLi, "pdfaSchema:prefix", "xmpMM", nameCache);
            SetChildContent(rdfLi, "pdfaSchema:schema", "XMP Media Management Schema", nameCache);

            XmlNode propertyWindow = GetOrAddChild(rdfLi, "pdfaSchema:property", nameCache);
            XmlNode propertyWindowRdfSeq = GetOrAddChild(propertyWindow, "rdf:Seq", nameCache);

            UpdatePropertyEntry(propertyWindowRdfSeq.ChildNodes, "InstanceID", "internal", "UUID based identifier for specific incarnation of a document", "URI", nameCache);
        }

        /// <summary>
        /// The PDF/A ID entry describes three properties, part, amd and conformance, each matched
        /// by name within the same sequence.
        /// </summary>
        private void UpdatePdfaIdSchemaEntry(List<XmlNode> items, XmlNameCache nameCache)
        {
            XmlNode rdfLi = FindOrAddListItem(items, "pdfaSchema:namespaceURI", "http://www.aiim.org/pdfa/ns/id/", nameCache);

            SetChildContent(rdfLi, "pdfaSchema:namespaceURI", "http://www.aiim.org/pdfa/ns/id/", nameCache);
            SetChildContent(rdfLi, "pdfaSchema:prefix", "pdfaid", nameCache);
            SetChildContent(rdfLi, "pdfaSchema:schema", "PDF/A ID Schema", nameCache);

            XmlNode propertyWindow = GetOrAddChild(rdfLi, "pdfaSchema:property", nameCache);
            XmlNode propertyWindowRdfSeq = GetOrAddChild(propertyWindow, "rdf:Seq", nameCache);

            UpdatePropertyEntry(propertyWindowRdfSeq.ChildNodes, "part", "internal", "Part of PDF/A standard", "Integer", nameCache);
            UpdatePropertyEntry(propertyWindowRdfSeq.ChildNodes, "amd", "internal", "Amendment of PDF/A standard", "Text", nameCache);
            UpdatePropertyEntry(propertyWindowRdfSeq.ChildNodes, "conformance", "internal", "Conformance level of PDF/A standard", "Text", nameCache);
        }

        /// <summary>
        /// Matches a property by its pdfaProperty:name, so a second run finds the Trapped entry
        /// added by the first and rewrites its category, description and type instead of adding
        /// another.
        /// </summary>
        private void UpdatePropertyEntry(List<XmlNode> items, String name, String category, String description, String valueType, XmlNameCache nameCache)
        {
            XmlNode rdfLi = FindOrAddListItem(items, "pdfaProperty:name", name, nameCache);

            SetChildContent(rdfLi, "pdfaProperty:category", category, nameCache);
            SetChildContent(rdfLi, "pdfaProperty:description", description, nameCache);
            SetChildContent(rdfLi, "pdfaProperty:name", name, nameCache);
            SetChildContent(rdfLi, "pdfaProperty:valueType", valueType, nameCache);
        }
        
        /// <summary>
        /// Scans the items in order and takes the first whose named child has exactly this content.
        /// Only an exact match reuses an item; otherwise a new one is appended and filled by the
        /// caller.
        /// </summary>
        private XmlNode FindOrAddListItem(List<XmlNode> items, String childName, string content, XmlNameCache nameCache)
        {
            XmlNode xmlnsPdfaidNode = null;

            for (int index = 0; index < items.Count; index++)
            {
                XmlNode window = items[index].SelectSingleNode(childName);
                if (window != null && window.Content == content)
                {
                    xmlnsPdfaidNode = items[index];
                    break;
                }
            }

            if (xmlnsPdfaidNode == null)
            {
                xmlnsPdfaidNode = AddListItem(items, nameCache);
            }

            return xmlnsPdfaidNode;
        }

        /// <summary>
        /// New entries are rdf:li elements with rdf:parseType="Resource", like the template's list
        /// items, so their children are read as properties of one resource; they are appended at
        /// the end of the list.
        /// </summary>
        private XmlNode AddListItem(List<XmlNode> items, XmlNameCache nameCache)
        {
            XmlNode listItem = new XmlNode(nameCache.GetName("rdf:li"));
            listItem.Attributes[nameCache.GetName("rdf:parseType")] = "Resource";
            items.Add(listItem);

            return listItem;
        }
    }
}
