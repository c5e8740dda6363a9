/*
 * Holds the text of a qualified name and derives prefix and local name by splitting at the first
 * colon. Equality and hashing use the text only, so a freshly built name finds an entry keyed by
 * another instance with the same text.
 */
namespace Mivoza.Pdf.Core.Xml
{
    /// <summary>
    /// Qualified XML name ("prefix:local" or "local"); names compare by their text.
    /// </summary>
    internal class XmlName
    {
        internal XmlName(string value)
        {
            this.Value = value;
        }

        internal string Value { get; private set; }

        internal string Prefix
        {
            get
            {
                // "a:b:c" gives prefix "a" and local name "b:c"; "svg" gives an empty prefix.
                int colon = this.Value.IndexOf(':');
                return colon < 0 ? string.Empty : this.Value.Substring(0, colon);
            }
        }

        internal string LocalName
        {
            get
            {
                int colon = this.Value.IndexOf(':');
                return colon < 0 ? this.Value : this.Value.Substring(colon + 1);
            }
        }

        public override bool Equals(object obj)
        {
            XmlName other = obj as XmlName;
            return other != null && other.Value == this.Value;
        }

        public override int GetHashCode()
        {
            return this.Value.GetHashCode();
        }

        public override string ToString()
        {
            return this.Value;
        }
    }
}
