using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;



namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents collection's attribute definition.
    /// </summary>
    public class PdfPortfolioAttributeDefinition
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPortfolioAttributeDefinition"/> class.
        /// </summary>
        public PdfPortfolioAttributeDefinition()
        {
            m_pageDocument = new PdfCosDictionary();
            m_pageDocument[PdfNames.Type] = PdfNames.CollectionField;
        }

        internal PdfPortfolioAttributeDefinition(PdfCosDictionary dictionary)
        {
            m_pageDocument = dictionary;
        }

        /// <summary>
        /// The position in this array is the numeric value of PdfPortfolioAttributeDefinitionType,
        /// so the order must match the enum.
        /// </summary>
        private static string[] s_subTypes = new string[] { "/S", "/D", "/N", "/F", "/Desc", "/ModDate", "/CreationDate", "/Size" };

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return m_pageDocument;
            }
        }

        /// <summary>
        /// Gets or sets the type of this attribute definition.
        /// </summary>
        public PdfPortfolioAttributeDefinitionType Type
        {
            get
            {
                PdfPortfolioAttributeDefinitionType type = PdfPortfolioAttributeDefinitionType.NoType;
                string subType = m_pageDocument.GetKeyValueAsString("/Subtype", null);

                if (subType != null)
                {
                    // An unrecognised /Subtype gives index -1, which is returned as whatever type
                    // has value -1.
                    int index = Array.IndexOf(s_subTypes, subType);
                    type = (PdfPortfolioAttributeDefinitionType)index;
                }

                return type;
            }

            set
            {
                // Negative types have no entry in the subtype table; a value past the end throws
                // IndexOutOfRangeException when the table is read.
                if ((int)value < 0)
                {
                    throw new ArgumentOutOfRangeException("Type", "Field type cannot be NoType or Unknown.");
                }

                string subType = s_subTypes[(int)value];
                m_pageDocument[PdfNames.Subtype] = PdfNames.GetMatchingName(subType);
            }
        }

        /// <summary>
        /// Gets or sets the attribute name.
        /// </summary>
        public string Name
        {
            get
            {
                return m_pageDocument.GetKeyValueAsString("/N", null);
            }

            set
            {
                if (value == null || value.Length == 0)
                {
                    // An empty name is rejected with the same null-argument exception as a null
                    // one.
                    throw new ArgumentNullException("Name", "Name cannot be null or empty.");
                }

                m_pageDocument[PdfNames.N] = new PdfCosString(value);
            }
        }

        /// <summary>
        /// Gets or sets the relative order. 
        /// </summary>
        public int Order
        {
            get
            {
                return m_pageDocument.GetKeyValueAsInteger("/O", 0);
            }

            set
            {
                m_pageDocument[PdfNames.O] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Indicates whether this attribute definition's value should be visible.
        /// </summary>
        public bool Visible
        {
            get
            {
                // A missing /V entry reads as true, so an attribute is visible unless it is turned
                // off.
                return m_pageDocument.GetKeyValueAsBool("/V", true);
            }

            set
            {
                m_pageDocument[PdfNames.V] = new PdfCosBoolean(value);
            }
        }

        /// <summary>
        /// Indicates whether this attribute definition's value can be changed in user interface.
        /// </summary>
        public bool Editable
        {
            get
            {
                // A missing /E entry reads as false, so an attribute is editable only when it is
                // turned on.
                return m_pageDocument.GetKeyValueAsBool("/E", false);
            }

            set
            {
                m_pageDocument[PdfNames.E] = new PdfCosBoolean(value);
            }
        }

        private PdfCosDictionary m_pageDocument;
    }
}
