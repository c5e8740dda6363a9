/*
 * Wraps a collection item dictionary as a string-keyed attribute map. The indexer turns each
 * attribute key into an escaped PDF name with a leading slash, and Keys reverses that mapping
 * while hiding the Type entry. A new instance starts with Type set to CollectionItem; a loaded one
 * wraps the given dictionary as it is.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using System;
using System.Collections.Generic;

namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents a PDF document collection item attributes dictionary.
    /// </summary>
    public class PdfPortfolioItemAttributes
    {
        #region Constructors

        /// <summary>
        /// Creates a new <see cref="PdfPortfolioItemAttributes"/> instance.
        /// </summary>
        public PdfPortfolioItemAttributes()
        {
            m_dictionary = new PdfCosDictionary();
            m_dictionary[PdfNames.Type] = PdfNames.CollectionItem;
        }

        internal PdfPortfolioItemAttributes(PdfCosDictionary dictionary)
        {
            m_dictionary = dictionary;
        }

        #endregion

        #region Properties

        internal PdfCosDictionary Dictionary
        {
            get
            {
                return m_dictionary;
            }
        }

        /// <summary>
        /// Gets or sets a collection item attribute value.
        /// </summary>
        /// <param name="attributeKey">Key of attribute.</param>
        /// <returns>Value of attribute.</returns>
        public PdfCosObject this[string attributeKey]
        {
            get
            {
                if (string.IsNullOrEmpty(attributeKey))
                {
                    throw new ArgumentNullException("attributeKey", "Attribute key cannot be null or empty.");
                }

                // The same prefix-and-escape is applied on get and set, so a key reads back what
                // was stored under it. "Type" may still be read here, since only the setter
                // refuses it.
                attributeKey = "/" + PdfSyntax.EscapeName(attributeKey);

                return m_dictionary[attributeKey];
            }
            set
            {
                if (string.IsNullOrEmpty(attributeKey))
                {
                    throw new ArgumentNullException("attributeKey", "Attribute key cannot be null or empty.");
                }

                // Compared before escaping and case-sensitively, so only the exact string "Type"
                // is refused.
                if (attributeKey == "Type")
                {
                    throw new ArgumentException("'Type' is a reserved key, it cannot be used as an attribute key.", "attributeKey");
                }

                attributeKey = "/" + PdfSyntax.EscapeName(attributeKey);

                // Null removes the key outright instead of storing a null entry.
                if (value != null)
                {
                    m_dictionary[attributeKey] = value;
                }
                else
                {
                    m_dictionary.RemoveKey(attributeKey);
                }
            }
        }

        /// <summary>
        /// Gets list of attribute keys.
        /// </summary>
        public string[] Keys
        {
            get
            {
                List<string> keys = new List<string>();

                string[] itemm_dictionarytKeys = m_dictionary.Keys;

                for (int i = 0; i < itemm_dictionarytKeys.Length; i++)
                {
                    // Raw keys include the leading slash, so "/Type" is skipped here. Substring(1)
                    // then drops the slash before unescaping, giving back the names the indexer
                    // accepts.
                    if (itemm_dictionarytKeys[i] != "/Type")
                    {
                        string key = PdfSyntax.UnescapeName(itemm_dictionarytKeys[i].Substring(1));
                        keys.Add(key);
                    }
                }

                return keys.ToArray();
            }
        }

        #endregion

        #region Fields

        private PdfCosDictionary m_dictionary;

        #endregion
    }
}
