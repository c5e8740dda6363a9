/*
 * Interns names by text so that equal names read in one load share one XmlName.
 */
using System.Collections.Generic;

namespace Mivoza.Pdf.Core.Xml
{
    /// <summary>
    /// Hands out one shared XmlName per name text.
    /// </summary>
    internal class XmlNameCache
    {
        private readonly Dictionary<string, XmlName> names = new Dictionary<string, XmlName>();

        internal XmlName GetName(string value)
        {
            XmlName name;
            // The first request for a text creates and stores the name; later ones return it.
            if (!this.names.TryGetValue(value, out name))
            {
                name = new XmlName(value);
                this.names[value] = name;
            }

            return name;
        }
    }
}
