using System.Collections.Generic;

namespace Mivoza.Pdf.Core.Xml
{
    /// <summary>
    /// Node of the small XML tree used for XMP metadata, XFDF and SVG: name, attributes (empty
    /// when none), child elements and text nodes, and text content.
    /// </summary>
    internal class XmlNode
    {
        private readonly List<XmlNode> childNodes = new List<XmlNode>();

        internal XmlNode(XmlName name)
        {
            this.Name = name;
            this.Attributes = new Dictionary<XmlName, string>();
        }

        internal XmlName Name { get; private set; }

        /// <summary>
        /// Gets the node type: an element, or a text node holding a piece of its parent element's
        /// text.
        /// </summary>
        internal XmlNodeType Type { get; set; }

        /// <summary>
        /// The document the element was read from; null for elements built in code.
        /// </summary>
        internal XmlDocument Document { get; set; }

        /// <summary>
        /// The declarations of the element's style attribute ("fill: red; stroke: none"), or null
        /// when it has none.
        /// </summary>
        internal Dictionary<string, string> Style
        {
            get
            {
                string style;
                if (this.Attributes == null || !this.Attributes.TryGetValue(new XmlName("style"), out style))
                {
                    return null;
                }

                return XmlDocument.ParseDeclarations(style);
            }
        }

        internal Dictionary<XmlName, string> Attributes { get; set; }

        internal List<XmlNode> ChildNodes
        {
            get { return this.childNodes; }
        }

        internal string Content { get; set; }

        internal XmlNode ParentNode { get; set; }

        /// <summary>
        /// The xmlns attribute that declares this element's prefix.
        /// </summary>
        internal XmlName XmlNamespace { get; set; }

        /// <summary>
        /// First child element with the given name, or null.
        /// </summary>
        internal XmlNode SelectSingleNode(string name)
        {
            return this.SelectSingleNode(name, null);
        }

        /// <summary>
        /// First child element with the given name that also carries the given attribute (such as a
        /// namespace declaration "xmlns:pdf"), or null.
        /// </summary>
        internal XmlNode SelectSingleNode(string name, string attribute)
        {
            foreach (XmlNode node in this.childNodes)
            {
                if (node.Name != null && node.Name.Value == name &&
                    (attribute == null || (node.Attributes != null && node.Attributes.ContainsKey(new XmlName(attribute)))))
                {
                    return node;
                }
            }

            return null;
        }

        /// <summary>
        /// All child elements with the given name.
        /// </summary>
        internal List<XmlNode> SelectNodes(string name)
        {
            List<XmlNode> result = new List<XmlNode>();
            foreach (XmlNode node in this.childNodes)
            {
                if (node.Name != null && node.Name.Value == name)
                {
                    result.Add(node);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns the namespace URI declared for a prefix on this element or an ancestor.
        /// </summary>
        private string LookupNamespace(string prefix)
        {
            string key = prefix.Length == 0 ? "xmlns" : "xmlns:" + prefix;
            for (XmlNode node = this; node != null; node = node.ParentNode)
            {
                string uri;
                if (node.Attributes != null && node.Attributes.TryGetValue(new XmlName(key), out uri))
                {
                    return uri;
                }
            }

            return prefix == "xml" ? "http://www.w3.org/XML/1998/namespace" : string.Empty;
        }

        internal virtual void Save(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(this.Name.Prefix, this.Name.LocalName, this.LookupNamespace(this.Name.Prefix));
            if (this.Attributes != null)
            {
                foreach (KeyValuePair<XmlName, string> attribute in this.Attributes)
                {
                    if (attribute.Key.Value == "xmlns")
                    {
                        writer.WriteAttributeString("xmlns", attribute.Value);
                    }
                    else if (attribute.Key.Prefix == "xmlns")
                    {
                        writer.WriteAttributeString("xmlns", attribute.Key.LocalName, null, attribute.Value);
                    }
                    else
                    {
                        string prefix = attribute.Key.Prefix;
                        writer.WriteAttributeString(prefix, attribute.Key.LocalName, prefix.Length == 0 ? null : this.LookupNamespace(prefix), attribute.Value);
                    }
                }
            }

            if (this.Content != null)
            {
                writer.WriteString(this.Content);
            }

            // Text nodes are written with the element's Content above.
            foreach (XmlNode node in this.childNodes)
            {
                if (node.Type == XmlNodeType.Element)
                {
                    node.Save(writer);
                }
            }

            writer.WriteEndElement();
        }
    }
}
