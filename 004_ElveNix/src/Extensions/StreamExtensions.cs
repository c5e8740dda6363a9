/*
 * Parses a stream as XML from its start, so the stream must be seekable and any earlier position
 * is discarded. Both readers have XmlResolver set to null, so external resources such as DTDs
 * referenced by the document are not fetched.
 */
using System.IO;
using System.Xml;
using System.Xml.Linq;

namespace ElveNix.Extensions
{
    internal static class StreamExtensions
    {
        public static XmlDocument ToXmlDocument(this Stream stream)
        {
            stream.Position = 0;
            var readerSettings = new XmlReaderSettings{XmlResolver = null};
            using var xmlReader = XmlReader.Create(stream, readerSettings);
            var xmlDocument = new XmlDocument {XmlResolver = null};
            xmlDocument.Load(xmlReader);
            return xmlDocument;
        }

        public static XElement ToXElement(this Stream stream)
        {
            stream.Position = 0;
            var readerSettings = new XmlReaderSettings{XmlResolver = null};
            using var xmlReader = XmlReader.Create(stream, readerSettings);
            return XElement.Load(xmlReader);
        }
    }
}
