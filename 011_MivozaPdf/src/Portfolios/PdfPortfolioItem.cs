/*
 * Describes one file in a portfolio, keeping its data in a FileSpecification. That
 * FileSpecification's QuoteOptions holds an EmbeddedFileDictionary, whose BuildNode holds an
 * EmbeddedFile. The payload, MimeType and both dates live on that innermost EmbeddedFile. FileName
 * and Description live on the FileSpecification itself, and the attribute dictionary sits under
 * its DisconnectDockingPane. Payload, MimeType and the date getters return null or
 * DateTime.MinValue when any level of the chain is missing, and their setters create the missing
 * levels first. A new item gets a fresh chain with both dates set to now, while a loaded item
 * wraps an existing dictionary.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using System;

namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents a PDF portfolio item.
    /// </summary>
    public class PdfPortfolioItem
    {
        #region Constructors

        /// <summary>
        /// Creates a new <see cref="PdfPortfolioItem"/> instance.
        /// </summary>
        public PdfPortfolioItem()
        {
            // The three levels are built inside out: the EmbeddedFile goes into the
            // EmbeddedFileDictionary's BuildNode, which in turn goes into the FileSpecification's
            // QuoteOptions.
            EmbeddedFile paramsDictionary = new EmbeddedFile();
            EmbeddedFileDictionary stream = new EmbeddedFileDictionary();
            stream.BuildNode = paramsDictionary;

            m_embeddedFileParamsDictionary = new FileSpecification();
            m_embeddedFileParamsDictionary.QuoteOptions = stream;

            m_itemValueString = new PdfCosString();

            // Now is read once, so CreationDate and ModifyDate start equal.
            DateTime dateTime = DateTime.Now;

            this.CreationDate = dateTime;
            this.ModifyDate = dateTime;
        }

        internal PdfPortfolioItem(PdfCosDictionary dictionary)
        {
            // Starts empty for loaded items; only the FileName setter puts a name into it.
            m_itemValueString = new PdfCosString();
            // Unlike the public constructor, a loaded item keeps its stored dates; only missing
            // dates are set to the current time below.
            m_embeddedFileParamsDictionary = new FileSpecification(dictionary);

            // Attributes are wrapped only when CI holds a dictionary; otherwise Attributes stays
            // null.
            PdfCosDictionary attributesDictionary = dictionary[PdfNames.CI] as PdfCosDictionary;

            if (attributesDictionary != null)
            {
                m_collectionItemAttributes = new PdfPortfolioItemAttributes(attributesDictionary);
            }

            DateTime dateTime = DateTime.Now;

            // DateTime.MinValue from the getter means the date is missing, including when the
            // chain down to the EmbeddedFile is absent; in that case the setter creates the chain.
            if (this.CreationDate == DateTime.MinValue)
            {
                this.CreationDate = dateTime;
            }
            if (this.ModifyDate == DateTime.MinValue)
            {
                this.ModifyDate = dateTime;
            }
        }

        internal PdfPortfolioItem(byte[] data)
            : this()
        {
            // Runs after the parameterless constructor, so the Payload setter stamps both dates
            // again with its own current time.
            this.Payload = data;
        }

        #endregion

        #region Properties

        internal FileSpecification EmbeddedFileParameters
        {
            get
            {
                return m_embeddedFileParamsDictionary;
            }
            set
            {
                m_embeddedFileParamsDictionary = value;
            }
        }

        internal PdfCosString ValueString
        {
            get
            {
                return m_itemValueString;
            }
            set
            {
                m_itemValueString = value;
            }
        }

        /// <summary>
        /// Gets or sets the resource data that can be associated with this item.
        /// </summary>
        public byte[] Payload
        {
            get
            {
                byte[] payload = null;

                // Each level is checked for null, so an incomplete chain yields null instead of
                // throwing.
                if (m_embeddedFileParamsDictionary != null && m_embeddedFileParamsDictionary.QuoteOptions != null && m_embeddedFileParamsDictionary.QuoteOptions.BuildNode != null)
                {
                    payload = m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.DisconnectDockingPane;
                }

                return payload;
            }
            set
            {
                // Only null is rejected; an empty array is stored like any other.
                if (value == null)
                {
                    throw new ArgumentNullException("Data");
                }

                if (m_embeddedFileParamsDictionary == null)
                {
                    m_embeddedFileParamsDictionary = new FileSpecification();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions = new EmbeddedFileDictionary();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions.BuildNode == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions.BuildNode = new EmbeddedFile();
                }

                m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.DisconnectDockingPane = value;
                // Storing a payload also resets the EmbeddedFile's DisconnectEditor and
                // QuoteOptions, which are the values CreationDate and ModifyDate read, so both
                // dates become the current time.
                m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.DisconnectEditor = DateTime.Now;
                m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.QuoteOptions = DateTime.Now;
            }
        }

        /// <summary>
        /// Gets or sets the file name of this item.
        /// </summary>
        public string FileName
        {
            get
            {
                return m_embeddedFileParamsDictionary.BuildNode;
            }
            set
            {
                // Writes only when the name differs, and then stores it both on the
                // FileSpecification and in ValueString, so the two stay equal.
                if (value != this.FileName)
                {
                    m_embeddedFileParamsDictionary.BuildNode = value;
                    m_itemValueString.Value = value;
                }
            }
        }

        /// <summary>
        /// Gets or sets a MIME type of an embedded file or attachment.
        ///  </summary>
        public string MimeType
        {
            get
            {
                string mimeType = null;

                if (m_embeddedFileParamsDictionary != null && m_embeddedFileParamsDictionary.QuoteOptions != null && m_embeddedFileParamsDictionary.QuoteOptions.BuildNode != null)
                {
                    // MimeType is kept on the EmbeddedFile's BuildNode, not on the
                    // FileSpecification.
                    mimeType = m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.BuildNode;
                }

                return mimeType;
            }
            set
            {
                if (m_embeddedFileParamsDictionary == null)
                {
                    m_embeddedFileParamsDictionary = new FileSpecification();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions = new EmbeddedFileDictionary();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions.BuildNode == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions.BuildNode = new EmbeddedFile();
                }

                m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.BuildNode = value;
                // Changing MimeType refreshes ModifyDate through the EmbeddedFile's QuoteOptions
                // but leaves CreationDate alone.
                m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.QuoteOptions = DateTime.Now;
            }
        }

        /// <summary>
        /// Gets or sets the description of this item.
        /// </summary>
        public string Description
        {
            get
            {
                return m_embeddedFileParamsDictionary.DisconnectEditor;
            }
            set
            {
                m_embeddedFileParamsDictionary.DisconnectEditor = value;
                // Changing the description also sets ModifyDate to now, which creates the
                // EmbeddedFile chain if it is missing.
                this.ModifyDate = DateTime.Now;
            }
        }

        /// <summary>
        /// Gets or sets the timestamp of the creation of this item.
        /// </summary>
        public DateTime CreationDate
        {
            get
            {
                DateTime creationDate = DateTime.MinValue;

                if (m_embeddedFileParamsDictionary != null && m_embeddedFileParamsDictionary.QuoteOptions != null && m_embeddedFileParamsDictionary.QuoteOptions.BuildNode != null)
                {
                    creationDate = m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.DisconnectEditor;
                }

                return creationDate;
            }
            set
            {
                if (m_embeddedFileParamsDictionary == null)
                {
                    m_embeddedFileParamsDictionary = new FileSpecification();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions = new EmbeddedFileDictionary();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions.BuildNode == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions.BuildNode = new EmbeddedFile();
                }

                // Only the EmbeddedFile's DisconnectEditor changes; ModifyDate is not touched.
                m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.DisconnectEditor = value;
            }
        }

        /// <summary>
        /// Gets or sets the timestamp of the last modification of this item.
        /// </summary>
        public DateTime ModifyDate
        {
            get
            {
                DateTime modificationDate = DateTime.MinValue;

                if (m_embeddedFileParamsDictionary != null && m_embeddedFileParamsDictionary.QuoteOptions != null && m_embeddedFileParamsDictionary.QuoteOptions.BuildNode != null)
                {
                    modificationDate = m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.QuoteOptions;
                }

                return modificationDate;
            }
            set
            {
                if (m_embeddedFileParamsDictionary == null)
                {
                    m_embeddedFileParamsDictionary = new FileSpecification();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions = new EmbeddedFileDictionary();
                }

                if (m_embeddedFileParamsDictionary.QuoteOptions.BuildNode == null)
                {
                    m_embeddedFileParamsDictionary.QuoteOptions.BuildNode = new EmbeddedFile();
                }

                // Only the EmbeddedFile's QuoteOptions changes; nothing else is updated.
                m_embeddedFileParamsDictionary.QuoteOptions.BuildNode.QuoteOptions = value;
            }
        }

        /// <summary>
        /// Gets or sets a collection of attributes associated with this item.
        /// </summary>
        public PdfPortfolioItemAttributes Attributes
        {
            get
            {
                return m_collectionItemAttributes;
            }
            set
            {
                // Reference comparison skips the write when the same object is assigned again. The
                // attributes dictionary goes under CI in the FileSpecification's
                // DisconnectDockingPane, and null writes a null entry there.
                if (m_collectionItemAttributes != value)
                {
                    m_collectionItemAttributes = value;

                    if (m_collectionItemAttributes != null)
                    {
                        m_embeddedFileParamsDictionary.DisconnectDockingPane[PdfNames.CI] = m_collectionItemAttributes.Dictionary;
                    }
                    else
                    {
                        m_embeddedFileParamsDictionary.DisconnectDockingPane[PdfNames.CI] = null;
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the folder this item belongs to.
        /// </summary>
        public PdfPortfolioFolder Folder
        {
            get
            {
                return m_folder;
            }
            set
            {
                // Plain reference: setting it writes nothing into the item's PDF objects and does
                // not add the item to the folder.
                m_folder = value;
            }
        }

        #endregion

        #region Fields

        /// <summary>
        /// Root of the chain that every PDF-backed property of the item reads or writes.
        /// </summary>
        private FileSpecification m_embeddedFileParamsDictionary;
        private PdfCosString m_itemValueString;
        private PdfPortfolioItemAttributes m_collectionItemAttributes;
        private PdfPortfolioFolder m_folder;

        #endregion
    }
}
