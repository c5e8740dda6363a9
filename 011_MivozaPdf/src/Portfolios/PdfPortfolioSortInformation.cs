/*
 * Wraps a collection-sort dictionary and exposes its A and S entries as .NET arrays. The public
 * constructor makes a new dictionary typed CollectionSort. The internal one wraps an existing
 * dictionary, so property setters write straight into it. Both getters accept either a single
 * value or an array and always return an array, or null when the entry is missing or of another
 * type.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents sort settings for a PDF portfolio.
    /// </summary>
    public class PdfPortfolioSortInformation
    {
        /// <summary>
        /// Backing dictionary. Every getter reads from it and every setter writes to it, with no
        /// cached copies.
        /// </summary>
        private PdfCosDictionary m_documentSortInformationDictionary;

        /// <summary>
        /// Creates <see cref="PdfPortfolioSortInformation"/> instance.
        /// </summary>
        public PdfPortfolioSortInformation()
        {
            m_documentSortInformationDictionary = new PdfCosDictionary();
            m_documentSortInformationDictionary[PdfNames.Type] = PdfNames.CollectionSort;
        }

        /// <summary>
        /// The given dictionary is kept as is, not copied. Its Type entry is not set or checked.
        /// </summary>
        internal PdfPortfolioSortInformation(PdfCosDictionary documentSortInformationDictionary)
        {
            m_documentSortInformationDictionary = documentSortInformationDictionary;
        }

        internal PdfCosDictionary DisableActivator
        {
            get { return m_documentSortInformationDictionary; }
        }

        /// <summary>
        /// Gets or sets whether sorting is performed in ascending order.
        /// </summary>
        public bool[] Ascending
        {
            get
            {
                bool[] ascending = null;

                // A may be an array of booleans or a single boolean, so both forms are checked.
                PdfCosArray ascArray = m_documentSortInformationDictionary[PdfNames.A] as PdfCosArray;

                if (ascArray == null)
                {
                    PdfCosBoolean asc = m_documentSortInformationDictionary[PdfNames.A] as PdfCosBoolean;

                    if (asc != null)
                    {
                        ascArray = new PdfCosArray();
                        // A single boolean is wrapped, so A = false reads as a one-element array
                        // holding false.
                        ascArray.Add(asc);
                    }
                }

                if (ascArray != null)
                {
                    ascending = new bool[ascArray.Length];

                    for (int i = 0; i < ascending.Length; i++)
                    {
                        PdfCosBoolean asc = ascArray[i] as PdfCosBoolean;

                        if (asc != null)
                        {
                            ascending[i] = asc.Value;
                        }
                        else
                        {
                            // An array entry that is not a boolean reads as true.
                            ascending[i] = true;
                        }
                    }
                }

                return ascending;
            }
            set
            {
                // Null or empty assigns null to the A entry instead of writing an empty array.
                if (value == null || value.Length == 0)
                {
                    m_documentSortInformationDictionary[PdfNames.A] = null;
                    return;
                }

                // Even one value is written as a one-element array.
                PdfCosArray ascArray = new PdfCosArray();

                for (int i = 0; i < value.Length; i++)
                {
                    ascArray.Add(new PdfCosBoolean(value[i]));
                }

                m_documentSortInformationDictionary[PdfNames.A] = ascArray;
            }
        }

        /// <summary>
        /// Gets or sets collections of custom fields which performed sorting.
        /// </summary>
        public string[] SortFields
        {
            get
            {
                string[] fields = null;

                // S may be an array of names or a single name, and a single name is wrapped the
                // same way as in Ascending.
                PdfCosArray fieldsArray = m_documentSortInformationDictionary[PdfNames.S] as PdfCosArray;

                if (fieldsArray == null)
                {
                    PdfCosName @field = m_documentSortInformationDictionary[PdfNames.S] as PdfCosName;

                    if (@field != null)
                    {
                        fieldsArray = new PdfCosArray();
                        fieldsArray.Add(@field);
                    }
                }

                if (fieldsArray != null)
                {
                    fields = new string[fieldsArray.Length];

                    for (int i = 0; i < fields.Length; i++)
                    {
                        string @field = fieldsArray.GetElementAsString(i);

                        // The element's text may start with the name slash, which is stripped
                        // before unescaping, so "/Size" becomes "Size".
                        if (@field.StartsWith("/"))
                        {
                            @field = @field.Substring(1);
                        }

                        @field = PdfSyntax.UnescapeName(@field);

                        fields[i] = @field;
                    }
                }

                return fields;
            }
            set
            {
                // Unlike Ascending, a null or empty value throws instead of clearing the entry.
                if (value == null || value.Length == 0)
                {
                    throw new ArgumentNullException("SortFields", "SortFields property cannot be null or empty.");
                }

                PdfCosArray fieldsArray = new PdfCosArray();

                for (int j = 0; j < value.Length; j++)
                {
                    // Each field is escaped and then given a leading slash, which is the reverse
                    // of the getter's strip-and-unescape steps.
                    string @field = "/" + PdfSyntax.EscapeName(value[j]);
                    fieldsArray.Add(new PdfCosName(@field));
                }

                m_documentSortInformationDictionary[PdfNames.S] = fieldsArray;
            }
        }
    }
}
