using System.Collections.Generic;
using System.IO;

namespace Mivoza.Pdf.Core.Xml
{
    /// <summary>
    /// An XML document read into XmlNode elements.
    /// </summary>
    internal class XmlDocument
    {
        internal XmlNode Root { get; set; }

        /// <summary>
        /// Reads the document; element names keep their prefixes, text goes to Content.
        /// </summary>
        internal void Load(Stream stream)
        {
            XmlNameCache names = new XmlNameCache();
            System.Xml.XmlReaderSettings settings = new System.Xml.XmlReaderSettings();
            settings.DtdProcessing = System.Xml.DtdProcessing.Ignore;
            settings.XmlResolver = null;
            XmlNode current = null;
            using (System.Xml.XmlReader reader = System.Xml.XmlReader.Create(stream, settings))
            {
                while (reader.Read())
                {
                    if (reader.NodeType == System.Xml.XmlNodeType.Element)
                    {
                        XmlNode node = new XmlNode(names.GetName(reader.Name));
                        bool empty = reader.IsEmptyElement;
                        if (reader.HasAttributes)
                        {
                            node.Attributes = new Dictionary<XmlName, string>();
                            while (reader.MoveToNextAttribute())
                            {
                                node.Attributes[names.GetName(reader.Name)] = reader.Value;
                            }

                            reader.MoveToElement();
                        }

                        string prefix = node.Name.Prefix;
                        XmlName declaration = names.GetName(prefix.Length == 0 ? "xmlns" : "xmlns:" + prefix);
                        if (node.Attributes != null && node.Attributes.ContainsKey(declaration))
                        {
                            node.XmlNamespace = declaration;
                        }

                        if (current == null)
                        {
                            this.Root = node;
                        }
                        else
                        {
                            current.ChildNodes.Add(node);
                            node.ParentNode = current;
                        }

                        if (!empty)
                        {
                            current = node;
                        }
                    }
                    else if (reader.NodeType == System.Xml.XmlNodeType.EndElement)
                    {
                        current = current != null ? current.ParentNode : null;
                    }
                    else if ((reader.NodeType == System.Xml.XmlNodeType.Text || reader.NodeType == System.Xml.XmlNodeType.CDATA) && current != null)
                    {
                        current.Content = current.Content + reader.Value;
                    }
                }
            }
        }
    }
}
