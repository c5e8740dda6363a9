namespace Mivoza.Pdf.Core.Xml
{
    /// <summary>
    /// A piece of XML kept as text and written out as it is.
    /// </summary>
    internal class XmlRawNode : XmlNode
    {
        private readonly string xml;

        internal XmlRawNode(string xml)
            : base(null)
        {
            this.xml = xml;
        }

        internal override void Save(System.Xml.XmlWriter writer)
        {
            writer.WriteRaw(this.xml);
        }
    }
}
