/*
 * Wraps the COS dictionary that holds DeviceN attributes. It adds no checks of its own, and the
 * dictionary is either supplied, created as a new PdfCosDictionaryContainer, or swapped through
 * CosDictionary.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents <see cref="PdfDeviceNColorSpace"/> attributes.
    /// </summary>
    public class PdfDeviceNAttributes
    {
        #region Internal Fields

        private PdfCosDictionary dictionary;

        #endregion Internal Fields

        #region Construction

        /// <summary>
        /// Keeps the given dictionary by reference, so changes made through either side are shared.
        /// </summary>
        internal PdfDeviceNAttributes(PdfCosDictionary dictionary)
        {
            this.dictionary = dictionary;
        }

        /// <summary>
        /// Initializes new instance of <see cref="PdfDeviceNAttributes"/> class.
        /// </summary>
        public PdfDeviceNAttributes() : this(new PdfCosDictionaryContainer())
        {

        }

        #endregion Construction

        #region Properties

        #region Internal Properties

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return dictionary;
            }
            set
            {
                // Replaces the wrapped dictionary with no null check.
                dictionary = value;
            }
        }
        #endregion Internal Properties

        #endregion Properties
    }
}
