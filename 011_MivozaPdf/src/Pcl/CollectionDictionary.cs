/*
 * Keeps a portfolio's Collection dictionary and its typed wrappers in step. The constructor taking
 * a dictionary wraps the Sort, Schema and Folders entries it finds, while the parameterless one
 * builds a fresh dictionary typed as a collection; both end with a root folder in place. Each
 * wrapper setter stores the new object and writes its underlying dictionary into the matching key
 * in the same step, so the field and the entry change together. The view mode has no field and is
 * parsed from and written to the View entry directly.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Portfolios;
using System;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Wraps a Collection dictionary holding the view mode, sort, schema and root folder of a
    /// portfolio.
    /// </summary>
    internal class CollectionDictionary
    {
        #region Constructors

        /// <summary>
        /// Starts from a fresh dictionary, so Sort and Schema stay unset until their setters are
        /// used.
        /// </summary>
        internal CollectionDictionary()
        {
            m_dictionary = new PdfCosDictionary();
            m_dictionary[PdfNames.Type] = PdfNames.Collection;

            // A new collection always gets a root folder, which is written to its Folders entry
            // through the setter.
            this.PortfolioFolder = new PdfPortfolioFolder();
        }

        /// <summary>
        /// Sort and Schema wrappers are only made when those entries are dictionaries, so a missing
        /// or other-typed entry leaves the property null, unlike Folders.
        /// </summary>
        internal CollectionDictionary(PdfCosDictionary dictionary)
        {
            m_dictionary = dictionary;

            PdfCosDictionary sortDictionary = m_dictionary[PdfNames.Sort] as PdfCosDictionary;

            if (sortDictionary != null)
            {
                m_sortInformation = new PdfPortfolioSortInformation(sortDictionary);
            }

            PdfCosDictionary schemaDictionary = m_dictionary[PdfNames.Schema] as PdfCosDictionary;

            if (schemaDictionary != null)
            {
                m_portfolioAttributeDefinitions = new PdfPortfolioAttributeDefinitions(schemaDictionary);
            }

            PdfCosDictionary folderDictionary = m_dictionary[PdfNames.Folders] as PdfCosDictionary;

            if (folderDictionary != null)
            {
                // Assigned to the field, not through the setter, so the existing Folders entry is
                // left untouched.
                m_portfolioFolder = new PdfPortfolioFolder(folderDictionary);
            }
            else
            {
                // When Folders is absent, a new root is created and written into the loaded
                // dictionary.
                this.PortfolioFolder = new PdfPortfolioFolder();
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Returns the live dictionary itself, so changes made through it bypass the wrapper
        /// fields.
        /// </summary>
        internal PdfCosDictionary Dictionary
        {
            get
            {
                return m_dictionary;
            }
        }

        /// <summary>
        /// Parsed from the View entry on each read; nothing is cached.
        /// </summary>
        internal PdfPortfolioDisplayMode DisplayMode
        {
            get
            {
                PdfPortfolioDisplayMode displayMode = PdfPortfolioDisplayMode.Details;

                // A missing View entry reads as Details; an unrecognised value also falls back to
                // Details.
                string value = m_dictionary.GetKeyValueAsString(PdfNames.View, "/D");

                // Matching is case-sensitive and includes the leading slash, so "D" without it
                // falls back to Details.
                switch (value)
                {
                    case "/D":
                    {
                        displayMode = PdfPortfolioDisplayMode.Details;
                        break;
                    }
                    case "/T":
                    {
                        displayMode = PdfPortfolioDisplayMode.Tile;
                        break;
                    }
                    case "/H":
                    {
                        displayMode = PdfPortfolioDisplayMode.Hidden;
                        break;
                    }
                }

                return displayMode;
            }
            set
            {
                // Uses the first letter of the enum member name, so Details gives "/D", Tile "/T"
                // and Hidden "/H".
                string name = "/" + value.ToString().Substring(0, 1);
                m_dictionary[PdfNames.View] = PdfNames.GetMatchingName(name);
            }
        }

        internal PdfPortfolioItem Initial
        {
            get
            {
                return m_initialItem;
            }
            set
            {
                // Only kept in memory; nothing is written to the dictionary.
                m_initialItem = value;
            }
        }

        /// <summary>
        /// Assigning the object already held writes nothing; otherwise the Sort entry is set to the
        /// wrapper's DisableActivator, or to null when cleared.
        /// </summary>
        internal PdfPortfolioSortInformation SortInformation
        {
            get
            {
                return m_sortInformation;
            }
            set
            {
                if (m_sortInformation != value)
                {
                    m_sortInformation = value;

                    if (m_sortInformation != null)
                    {
                        m_dictionary[PdfNames.Sort] = m_sortInformation.DisableActivator;
                    }
                    else
                    {
                        m_dictionary[PdfNames.Sort] = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern as SortInformation, writing the wrapper's CosDictionary into Schema.
        /// </summary>
        internal PdfPortfolioAttributeDefinitions PortfolioAttributeDefinitions
        {
            get
            {
                return m_portfolioAttributeDefinitions;
            }
            set
            {
                if (m_portfolioAttributeDefinitions != value)
                {
                    m_portfolioAttributeDefinitions = value;

                    if (m_portfolioAttributeDefinitions != null)
                    {
                        m_dictionary[PdfNames.Schema] = m_portfolioAttributeDefinitions.CosDictionary;
                    }
                    else
                    {
                        m_dictionary[PdfNames.Schema] = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern again for Folders. Both constructors route a freshly made root through
        /// here, so the new folder's dictionary lands in the entry.
        /// </summary>
        internal PdfPortfolioFolder PortfolioFolder
        {
            get
            {
                return m_portfolioFolder;
            }
            set
            {
                if (m_portfolioFolder != value)
                {
                    m_portfolioFolder = value;

                    if (m_portfolioFolder != null)
                    {
                        m_dictionary[PdfNames.Folders] = m_portfolioFolder.Dictionary;
                    }
                    else
                    {
                        m_dictionary[PdfNames.Folders] = null;
                    }
                }
            }
        }

        #endregion

        #region Fields

        /// <summary>
        /// The dictionary being edited; the wrappers below mirror its Sort, Schema and Folders
        /// entries.
        /// </summary>
        private PdfCosDictionary m_dictionary;
        private PdfPortfolioItem m_initialItem;
        private PdfPortfolioSortInformation m_sortInformation;
        private PdfPortfolioAttributeDefinitions m_portfolioAttributeDefinitions;
        private PdfPortfolioFolder m_portfolioFolder;

        #endregion
    }
}
