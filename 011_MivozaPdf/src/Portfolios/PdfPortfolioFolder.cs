/*
 * Wraps one folder node of a portfolio's folder tree around a PDF dictionary. Name, Description,
 * ID and the dates are read and written straight through that dictionary. The Parent,
 * PortfolioAttributes and Thumbnail objects are kept in fields and mirrored into it. Child folders
 * are exposed through a PdfPortfolioFolderCollection, which is built from the dictionary's
 * Child/Next chain when the folder is constructed. Folder IDs are handled by depth-first walks
 * over that tree: GetMaxID finds the highest existing ID, EnumerateID renumbers the subtree in
 * pre-order, and GetFolder finds a folder by ID.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;
using System;

namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents a PDF portfolio folder.
    /// </summary>
    public class PdfPortfolioFolder
    {
        #region Constructors

        /// <summary>
        /// Creates a new <see cref="PdfPortfolioFolder"/> instance.
        /// </summary>
        public PdfPortfolioFolder()
            : this(new PdfCosDictionaryContainer())
        {
            // The chained constructor has already built Folders from the new dictionary; Type and
            // both dates are only set afterwards.
            m_dictionary[PdfNames.Type] = PdfNames.Folder;
            this.CreationDate = DateTime.Now;
            this.ModifyDate = DateTime.Now;
        }

        /// <summary>
        /// Creates a new <see cref="PdfPortfolioFolder"/> instance.
        /// </summary>
        /// <param name="name">Portfolio folder name.</param>
        public PdfPortfolioFolder(string name)
            : this()
        {
            // Goes through the Name setter, so a null or empty name throws after the base folder
            // has been fully set up.
            this.Name = name;
        }

        /// <summary>
        /// Used for both new and loaded folders. Building the collection here reads the Child
        /// entry, which recursively wraps every descendant folder dictionary.
        /// </summary>
        internal PdfPortfolioFolder(PdfCosDictionary dictionary)
        {
            m_dictionary = dictionary;
            this.m_portfolioFolders = new PdfPortfolioFolderCollection(this);
        }

        #endregion

        #region Properties

        /// <summary>
        /// The setter swaps only the backing dictionary; Folders and the Parent,
        /// PortfolioAttributes and Thumbnail fields keep what they held.
        /// </summary>
        internal PdfCosDictionary Dictionary
        {
            get
            {
                return m_dictionary;
            }
            set
            {
                m_dictionary = value;
            }
        }

        /// <summary>
        /// Reads -1 when the dictionary has no ID entry; the setter always stores a new number
        /// object.
        /// </summary>
        internal int ID
        {
            get
            {
                return m_dictionary.GetKeyValueAsInteger(PdfNames.ID, -1);
            }
            set
            {
                m_dictionary[PdfNames.ID] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets or sets the relative name of the portfolio folder.
        /// </summary>
        public string Name
        {
            get
            {
                // A missing Name entry reads as an empty string.
                return m_dictionary.GetKeyValueAsString(PdfNames.Name, string.Empty);
            }
            set
            {
                // Null and empty names are both rejected with ArgumentNullException.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentNullException("Name");
                }

                m_dictionary[PdfNames.Name] = new PdfCosString(value);
            }
        }

        /// <summary>
        /// Gets or sets the description of the folder.
        /// </summary>
        public string Description
        {
            get
            {
                return m_dictionary.GetKeyValueAsString(PdfNames.Desc, string.Empty);
            }
            set
            {
                // Null is written as a null Desc entry rather than as a PdfCosString.
                if (value != null)
                {
                    m_dictionary[PdfNames.Desc] = new PdfCosString(value);
                }
                else
                {
                    m_dictionary[PdfNames.Desc] = null;
                }
            }
        }

        /// <summary>
        /// Gets or sets the timestamp of the folder creation.
        /// </summary>
        public DateTime CreationDate
        {
            get
            {
                // DateTime.MinValue marks a missing or empty CreationDate entry; otherwise the
                // stored PDF date string is parsed.
                DateTime dateTime = DateTime.MinValue;

                string dateString = m_dictionary.GetKeyValueAsString(PdfNames.CreationDate, string.Empty);

                if (dateString != string.Empty)
                {
                    dateTime = PdfStringHelper.ParsePdfDate(dateString);
                }

                return dateTime;
            }
            set
            {
                // The value is stored as a PDF date string, so the getter has to parse it back
                // with ParsePdfDate.
                m_dictionary[PdfNames.CreationDate] = new PdfCosString(PdfStringHelper.ToPdfDate(value));
            }
        }

        /// <summary>
        /// Gets or sets the timestamp of the last modification of the folder.
        /// </summary>
        public DateTime ModifyDate
        {
            get
            {
                // Returns DateTime.MinValue when ModDate is missing or empty.
                DateTime dateTime = DateTime.MinValue;

                string dateString = m_dictionary.GetKeyValueAsString(PdfNames.ModDate, string.Empty);

                if (dateString != string.Empty)
                {
                    dateTime = PdfStringHelper.ParsePdfDate(dateString);
                }

                return dateTime;
            }
            set
            {
                m_dictionary[PdfNames.ModDate] = new PdfCosString(PdfStringHelper.ToPdfDate(value));
            }
        }

        /// <summary>
        /// Gets the parent folder.
        /// </summary>
        public PdfPortfolioFolder Parent
        {
            get
            {
                return m_parent;
            }
            internal set
            {
                // Writes only when the parent actually changes. The parent's own dictionary is
                // stored under Parent, and null clears the entry. The folder collection sets this
                // on insert, replace and remove.
                if (value != m_parent)
                {
                    m_parent = value;

                    if (m_parent != null)
                    {
                        m_dictionary[PdfNames.Parent] = m_parent.Dictionary;
                    }
                    else
                    {
                        m_dictionary[PdfNames.Parent] = null;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the child folders.
        /// </summary>
        public PdfPortfolioFolderCollection Folders
        {
            get
            {
                // Created once by the internal constructor; the collection's overrides keep the
                // Child and Next entries in step with its order.
                return this.m_portfolioFolders;
            }
        }

        /// <summary>
        /// Gets or sets the collection item attributes assigned to this folder.
        /// </summary>
        public PdfPortfolioItemAttributes PortfolioAttributes
        {
            get
            {
                return m_collectionItemAttributes;
            }
            set
            {
                // Reference comparison skips rewriting CI when the same object is assigned again;
                // null writes a null CI entry.
                if (m_collectionItemAttributes != value)
                {
                    m_collectionItemAttributes = value;

                    if (m_collectionItemAttributes != null)
                    {
                        m_dictionary[PdfNames.CI] = m_collectionItemAttributes.Dictionary;
                    }
                    else
                    {
                        m_dictionary[PdfNames.CI] = null;
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the thumbnail image used to represent the portable collection folder in a navigation interface.
        /// </summary>
        public PdfImage Thumbnail
        {
            get
            {
                return m_image;
            }
            set
            {
                // The image's ImageObject, not the PdfImage itself, is stored under Thumb; null
                // writes a null entry.
                if (m_image != value)
                {
                    m_image = value;

                    if (m_image != null)
                    {
                        m_dictionary[PdfNames.Thumb] = m_image.ImageObject;
                    }
                    else
                    {
                        m_dictionary[PdfNames.Thumb] = null;
                    }
                }
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns the largest ID in this folder's subtree, or -1 when no folder in it has an ID.
        /// Example: a root with ID 0 has children with IDs 3 and 5, and the latter has a child with
        /// ID 2; the result is 5.
        /// </summary>
        internal int GetMaxID()
        {
            int maxID = -1;

            if (maxID < ID)
            {
                maxID = ID;
            }

            for (int i = 0; i < m_portfolioFolders.Count; i++)
            {
                int id = m_portfolioFolders[i].GetMaxID();

                if (maxID < id)
                {
                    maxID = id;
                }
            }

            return maxID;
        }

        /// <summary>
        /// Numbers this folder and its descendants in pre-order starting at value, leaving value
        /// one past the last number used. Example: value 1 on a root with children A (which has
        /// child C) and B gives root 1, A 2, C 3, B 4, and value ends at 5.
        /// </summary>
        internal void EnumerateID(ref int value)
        {
            ID = value;
            value++;

            for (int i = 0; i < m_portfolioFolders.Count; i++)
            {
                m_portfolioFolders[i].EnumerateID(ref value);
            }
        }

        /// <summary>
        /// Depth-first pre-order search that returns the first folder whose ID matches, or null. A
        /// folder without an ID reads as -1, so asking for -1 matches the first such folder.
        /// </summary>
        internal PdfPortfolioFolder GetFolder(int id)
        {
            PdfPortfolioFolder folder = null;

            if (ID == id)
            {
                folder = this;
            }
            else
            {
                for (int i = 0; i < m_portfolioFolders.Count; i++)
                {
                    // Stops at the first child subtree that contains the ID; later siblings are
                    // not searched.
                    folder = m_portfolioFolders[i].GetFolder(id);

                    if (folder != null)
                    {
                        break;
                    }
                }
            }

            return folder;
        }

        #endregion

        #region Fields

        /// <summary>
        /// Backing store for the folder's PDF entries; the property setters write into it.
        /// </summary>
        private PdfCosDictionary m_dictionary;
        /// <summary>
        /// A loaded folder gets this from the collection that loads it, not from its own Parent
        /// entry.
        /// </summary>
        private PdfPortfolioFolder m_parent;
        private PdfPortfolioFolderCollection m_portfolioFolders;
        /// <summary>
        /// Neither this nor m_image is restored from the CI or Thumb entries when a folder is
        /// loaded, so both properties start null for loaded folders.
        /// </summary>
        private PdfPortfolioItemAttributes m_collectionItemAttributes;
        private PdfImage m_image;

        #endregion
    }
}
