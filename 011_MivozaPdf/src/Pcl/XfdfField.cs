using System.Collections.Generic;

namespace Mivoza.Pdf.Pcl
{
    internal class XfdfField
    {
        private string name;
        private string value;
        private XfdfFieldCollection children;

        internal XfdfField(string name, string value)
        {
            this.name = name;
            this.value = value;
        }

        public string Name
        {
            get { return name; }
            internal set { name = value; }
        }

        public string Value
        {
            get { return value; }
            internal set { this.value = value; }
        }

        internal XfdfFieldCollection Children
        {
            get { return children; }
            set { children = value; }
        }
    }

    /// <summary>
    /// A list of exchanged form fields; the owner argument is not kept.
    /// </summary>
    internal sealed class XfdfFieldCollection : List<XfdfField>
    {
        internal XfdfFieldCollection(XfdfDocument owner) {}
    }

    internal class XfdfDocument
    {
        private string fileName;
        private string href;
        private bool modified = true;
        private XfdfFieldCollection fields;

        internal XfdfDocument()
        {
            fileName = "";
        }

        internal XfdfDocument(System.IO.Stream stream)
        {
            fileName = "";
            Parse(stream);
        }

        internal string FileName
        {
            get { return fileName; }
            set { fileName = value; }
        }

        internal string Href
        {
            get { return href; }
        }

        internal XfdfFieldCollection Fields
        {
            get { return fields; }
        }

        /// <summary>
        /// Parses a form data stream and disposes of the stream once parsing ends, whether or not
        /// it succeeds.
        /// </summary>
        internal static XfdfDocument Load(System.IO.Stream stream)
        {
            return Load("", stream);
        }

        internal static XfdfDocument Load(string source, System.IO.Stream stream)
        {
            var context = new XfdfDocument();
            try
            {
                context.Parse(stream);
            }
            catch
            {
                throw;
            }
            finally
            {
                // A null source leaves the stream open for the caller; the single-argument
                // overload passes an empty source, so it always closes the stream.
                if (source != null)
                {
                    stream.Dispose();
                }
            }

            return context;
        }

        public void ListAspect()
        {
            OrderContext(true);
        }

        /// <summary>
        /// Only a context that has a file name and is currently unmodified changes state; the force
        /// argument has no effect here.
        /// </summary>
        protected void OrderContext(bool force)
        {
            if (!modified
                && fileName != "")
            {
                modified = true;
            }
        }

        protected void Parse(System.IO.Stream stream)
        {
            var document = new Core.Xml.XmlDocument();
            document.Load(stream);
            var parser = new XfdfParser(document);
            parser.Parse();
            fields = parser.Fields;
            href = parser.Href;
            document = null;
        }
    }

    internal class XfdfParser
    {
        private Core.Xml.XmlDocument document;
        private XfdfFieldCollection fields;
        private string href;

        internal XfdfParser(Core.Xml.XmlDocument document)
        {
            this.document = document;
        }

        internal XfdfFieldCollection Fields
        {
            get { return fields; }
        }

        internal string Href
        {
            get { return href; }
        }

        /// <summary>
        /// Reads the href attribute from the f element and the nested field list from the fields
        /// element; a missing element leaves the matching property null.
        /// </summary>
        internal void Parse()
        {
            var root = document.Root;
            Core.Xml.XmlNode fileNode = root.SelectSingleNode("f");
            var hrefName = new Core.Xml.XmlName("href");
            if (fileNode != null
                && fileNode.Attributes[hrefName] != null)
            {
                href = fileNode.Attributes[hrefName].Trim();
            }

            Core.Xml.XmlNode fieldsNode = root.SelectSingleNode("fields");
            if (fieldsNode != null)
            {
                fields = ParseFields(fieldsNode.ChildNodes);
            }
        }

        private XfdfFieldCollection ParseFields(List<Core.Xml.XmlNode> nodes)
        {
            var result = ReadFields(nodes);
            result = Flatten(result);
            return result;
        }

        /// <summary>
        /// Fields without a non-empty name are skipped along with their children. A field with
        /// child field nodes takes its value from them only; its own value element is ignored.
        /// </summary>
        private XfdfFieldCollection ReadFields(List<Core.Xml.XmlNode> nodes)
        {
            var result = new XfdfFieldCollection(null);
            var nameAttribute = new Core.Xml.XmlName("name");
            for (var index = 0; index < nodes.Count; index++)
            {
                var name = "";
                var value = "";
                var node = nodes[index];
                if (node.Attributes[nameAttribute] != null)
                {
                    name = node.Attributes[nameAttribute].Trim();
                }

                if (name.Length > 0)
                {
                    var field = new XfdfField(name, value);
                    result.Add(field);
                    List<Core.Xml.XmlNode> childNodes = node.SelectNodes("field");
                    if (childNodes.Count > 0)
                    {
                        field.Children = ReadFields(childNodes);
                    }
                    else
                    {
                        Core.Xml.XmlNode valueNode = node.SelectSingleNode("value");
                        if (valueNode != null)
                        {
                            field.Value = valueNode.Content;
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Produces dotted full names for leaf fields only; a group a holding b with value 1 yields
        /// a single pair a.b = 1.
        /// </summary>
        private XfdfFieldCollection Flatten(XfdfFieldCollection fieldList)
        {
            var result = new XfdfFieldCollection(null);
            for (var index = 0; index < fieldList.Count; index++)
            {
                AddFlattened(result, fieldList[index].Name, fieldList[index]);
            }

            return result;
        }

        private void AddFlattened(XfdfFieldCollection result, string fullName, XfdfField field)
        {
            int index;
            // Fields with children contribute no pair of their own, so group values never reach
            // the flat list.
            if (field.Children != null
                && field.Children.Count > 0)
            {
                for (index = 0; index < field.Children.Count; index++)
                {
                    AddFlattened(result, fullName + "." + field.Children[index].Name,
                        field.Children[index]);
                }

                return;
            }

            var flattened = new XfdfField(fullName, field.Value);
            result.Add(flattened);
        }
    }
}
