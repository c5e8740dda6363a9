/*
 * Load reads an XML stream with System.Xml.XmlReader into a tree of XmlNode elements, keeping one
 * open element as the cursor. Each element is attached under the cursor and, unless self-closing,
 * becomes the new cursor. When an element named style closes, its gathered text is parsed as CSS
 * rules into Css. One XmlNameCache per Load call gives equal names one shared XmlName.
 * ParseDeclarations serves both these rules and XmlNode.Style.
 */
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
        /// The rules of the document's style elements by selector (".class" or an element name),
        /// or null when it has none.
        /// </summary>
        internal Dictionary<string, Dictionary<string, string>> Css { get; private set; }

        /// <summary>
        /// Reads CSS declarations "name: value; name: value" into a map.
        /// </summary>
        internal static Dictionary<string, string> ParseDeclarations(string text)
        {
            // Later duplicates overwrite earlier ones; for example "fill: red; stroke:none;" gives
            // fill=red and stroke=none, and the empty piece after the last ';' has no colon and is
            // dropped.
            Dictionary<string, string> declarations = new Dictionary<string, string>();
            foreach (string declaration in text.Split(';'))
            {
                int colon = declaration.IndexOf(':');
                // A piece with no colon or with the colon first is skipped, and the value keeps
                // any further colons: "a: b:c" gives a="b:c".
                if (colon > 0)
                {
                    declarations[declaration.Substring(0, colon).Trim()] = declaration.Substring(colon + 1).Trim();
                }
            }

            return declarations;
        }

        private void AddStyleSheet(string text)
        {
            // Created only when a style sheet is found, so Css stays null otherwise; several style
            // elements add to the same map.
            if (this.Css == null)
            {
                this.Css = new Dictionary<string, Dictionary<string, string>>();
            }

            int position = 0;
            while (true)
            {
                // A rule is the text before '{' up to the next '}'; the loop stops once no full
                // brace pair remains, so trailing unclosed text is ignored.
                int open = text.IndexOf('{', position);
                int close = open < 0 ? -1 : text.IndexOf('}', open);
                if (close < 0)
                {
                    break;
                }

                Dictionary<string, string> declarations = ParseDeclarations(text.Substring(open + 1, close - open - 1));
                // For "p, .x { color: red }" both "p" and ".x" map to the same declarations
                // dictionary; a later rule with the same selector replaces it rather than merging.
                foreach (string selector in text.Substring(position, open - position).Split(','))
                {
                    string name = selector.Trim();
                    if (name.Length > 0)
                    {
                        this.Css[name] = declarations;
                    }
                }

                position = close + 1;
            }
        }

        /// <summary>
        /// Reads the document; element names keep their prefixes, text goes to Content and, as a
        /// text node, to the element's children.
        /// </summary>
        internal void Load(Stream stream)
        {
            XmlNameCache names = new XmlNameCache();
            System.Xml.XmlReaderSettings settings = new System.Xml.XmlReaderSettings();
            // No DTD is processed and no resolver is set, so external entities are not fetched.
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
                        node.Document = this;
                        // Read before the attribute loop moves the reader; a self-closing element
                        // yields no EndElement, so it must never become the cursor.
                        bool empty = reader.IsEmptyElement;
                        if (reader.HasAttributes)
                        {
                            // Replaces the empty dictionary from the XmlNode constructor only when
                            // attributes exist.
                            node.Attributes = new Dictionary<XmlName, string>();
                            while (reader.MoveToNextAttribute())
                            {
                                node.Attributes[names.GetName(reader.Name)] = reader.Value;
                            }

                            reader.MoveToElement();
                        }

                        string prefix = node.Name.Prefix;
                        // Only a declaration on the element itself is recorded; a prefix declared
                        // on an ancestor leaves XmlNamespace null.
                        XmlName declaration = names.GetName(prefix.Length == 0 ? "xmlns" : "xmlns:" + prefix);
                        if (node.Attributes != null && node.Attributes.ContainsKey(declaration))
                        {
                            node.XmlNamespace = declaration;
                        }

                        // With no open element the node is the document element.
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
                        // Content here is all text and CDATA appended while the style element was
                        // open.
                        if (current != null && current.Name.LocalName == "style" && current.Content != null)
                        {
                            this.AddStyleSheet(current.Content);
                        }

                        current = current != null ? current.ParentNode : null;
                    }
                    else if ((reader.NodeType == System.Xml.XmlNodeType.Text || reader.NodeType == System.Xml.XmlNodeType.CDATA) && current != null)
                    {
                        // Null plus a string gives the string, so the first piece needs no check;
                        // the same text is also kept as a child text node, which Save skips.
                        current.Content = current.Content + reader.Value;
                        XmlNode text = new XmlNode(names.GetName("#text"));
                        text.Type = XmlNodeType.Text;
                        text.Document = this;
                        text.Content = reader.Value;
                        text.ParentNode = current;
                        current.ChildNodes.Add(text);
                    }
                }
            }
        }
    }
}
