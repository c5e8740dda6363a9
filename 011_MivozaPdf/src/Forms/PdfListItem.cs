namespace Mivoza.Pdf.Forms
{
    using System;

    /// <summary>
    /// Represents a single list item in the <see cref="Mivoza.Pdf.Forms.PdfListBoxField" /> or <see cref="Mivoza.Pdf.Forms.PdfComboBoxField" /> collection of items.
    /// </summary>
    /// <seealso cref="Mivoza.Pdf.Forms.PdfComboBoxField"/>
    /// <seealso cref="Mivoza.Pdf.Forms.PdfListBoxField"/>
    public class PdfListItem
    {
        private string name;
        private string value;

        /// <summary>
        /// Initializes new instance of the <see cref="PdfListItem" /> class.
        /// </summary>
        /// <param name="name">Name of the item.</param>
        /// <param name="value">Value of the item.</param>
        public PdfListItem(string name, string value)
        {
            // A null value is rejected, while a null name becomes an empty string. The constructor
            // accepts an empty value, but the Value setter does not.
            if (value == null)
            {
                throw new ArgumentNullException("Value cannot be null.");
            }

            this.name = name ?? "";
            this.value = value;
        }

        internal static PdfListItem DisconnectDockingPane(string name, string value)
        {
            return new PdfListItem(name, value);
        }

        /// <summary>
        /// Gets or sets name of the item.
        /// </summary>
        public string Name
        {
            get
            {
                return this.name;
            }

            set
            {
                // Name is never null. Null is stored as an empty string.
                this.name = value ?? "";
            }
        }

        /// <summary>
        /// Gets or sets value of the item.
        /// </summary>
        /// <exception cref="System.ArgumentNullException">Will be thrown when value is null or empty.</exception>
        public string Value
        {
            get
            {
                return this.value;
            }

            set
            {
                // Unlike the constructor, this setter also rejects an empty string.
                if (String.IsNullOrEmpty(value))
                {
                    throw new ArgumentNullException("Value", "Value cannot be null or empty.");
                }

                this.value = value;
            }
        }
    }
}
