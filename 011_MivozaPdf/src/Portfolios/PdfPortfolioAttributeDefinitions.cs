/*
 * Wraps a collection schema dictionary and keeps a map of wrapper objects beside it. Map keys use
 * the name form of the schema keys, "/" followed by the escaped name. The indexer takes plain
 * names and converts them. Writes go to both the COS dictionary and the map, so the two stay in
 * step, and Keys turns the name form back into plain names.
 */
using System.Collections.Generic;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;





namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents the collection's attribute definitions.
    /// </summary>
    public class PdfPortfolioAttributeDefinitions
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPortfolioAttributeDefinitions"/> class.
        /// </summary>
        public PdfPortfolioAttributeDefinitions()
        {
            m_pdfCosAttributeDefinitions = new PdfCosDictionary();
            m_pdfCosAttributeDefinitions[PdfNames.Type] = PdfNames.CollectionSchema;
            m_attributeDefinitions = new Dictionary<string, PdfPortfolioAttributeDefinition>();
        }

        internal PdfPortfolioAttributeDefinitions(PdfCosDictionary dictionary)
        {
            m_pdfCosAttributeDefinitions = dictionary;

            m_attributeDefinitions = new Dictionary<string, PdfPortfolioAttributeDefinition>();

            // Only entries whose value is a dictionary are wrapped. Others, such as the /Type
            // name, are left out of the map, but they stay in the COS dictionary.
            string[] keys = dictionary.Keys;

            foreach (string key in keys)
            {
                PdfCosDictionary pdfCosAttributeDefinition = dictionary[key] as PdfCosDictionary;

                if (pdfCosAttributeDefinition != null)
                {
                    PdfPortfolioAttributeDefinition attributeDefinition = new PdfPortfolioAttributeDefinition(pdfCosAttributeDefinition);
                    m_attributeDefinitions[key] = attributeDefinition;
                }
            }
        }

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return m_pdfCosAttributeDefinitions;
            }
        }

        /// <summary>
        /// Gets or sets the attribute definition with the specified key.
        /// </summary>
        public PdfPortfolioAttributeDefinition this[string key]
        {
            get
            {
                if (key == null || key.Length == 0)
                {
                    throw new System.ArgumentNullException("key", "key cannot be null or empty.");
                }

                // A plain name such as "Size" is looked up as "/Size", after escaping. An unknown
                // key returns null rather than throwing.
                key = "/" + Pcl.PdfSyntax.EscapeName(key);

                if (m_attributeDefinitions.ContainsKey(key))
                {
                    return m_attributeDefinitions[key];
                }

                return null;
            }

            set
            {
                if (key == null || key.Length == 0)
                {
                    throw new System.ArgumentNullException("key", "key cannot be null or empty.");
                }

                // The raw key is compared before escaping, because the schema's own /Type entry
                // holds the CollectionSchema name.
                if (key == "Type")
                {
                    throw new System.ArgumentException("'Type' is a reserved key.", "key");
                }

                key = "/" + Pcl.PdfSyntax.EscapeName(key);

                // A null value removes the key from both the map and the COS dictionary. A
                // non-null value replaces any earlier definition under the same key.
                if (value != null)
                {
                    m_pdfCosAttributeDefinitions[key] = value.CosDictionary;
                    m_attributeDefinitions[key] = value;
                }
                else
                {
                    if (m_attributeDefinitions.ContainsKey(key))
                    {
                        m_attributeDefinitions.Remove(key);
                    }
                    
                    m_pdfCosAttributeDefinitions.RemoveKey(key);
                }
            }
        }

        /// <summary>
        /// Gets a collection containing the keys in the <see cref="PdfPortfolioAttributeDefinitions"/> instance.
        /// </summary>
        public string[] Keys
        {
            get
            {
                string[] keys = new string[m_attributeDefinitions.Count];

                m_attributeDefinitions.Keys.CopyTo(keys, 0);

                for (int i = 0; i < keys.Length; ++i)
                {
                    // Drops the leading "/" and unescapes, so the keys come back in the same form
                    // the indexer accepts. The order follows the map's enumeration.
                    keys[i] = Pcl.PdfSyntax.UnescapeName(keys[i].Substring(1));
                }

                return keys;
            }
        }

        private PdfCosDictionary m_pdfCosAttributeDefinitions;

        private Dictionary<string, PdfPortfolioAttributeDefinition> m_attributeDefinitions;
    }
}
