using System;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Represents Cos name.
    /// </summary>
    public class PdfCosName : PdfCosObject
    {
        private string nameString;

        /// <summary>
        /// Creates new instance of PdfCosName.
        /// </summary>
        public PdfCosName()
        {
            this.type = PdfCosObjectType.Name;
        }

        /// <summary>
        /// Creates new instance of PdfCosName.
        /// </summary>
        /// <param name="value">Name string.</param>
        public PdfCosName(string value)
            : this()
        {
            // Goes through the setter, so the same leading-slash check applies here.
            this.Value = value;
        }

        /// <summary>
        /// Gets or sets name string.
        /// </summary>
        public string Value
        {
            get { return this.nameString; }
            set
            {
                if (value == null || value.Length == 0)
                    throw new ArgumentNullException("Value cannot be null or empty.");

                // The slash is stored as part of the value, so ToString and Equals work on the
                // text that starts with "/".
                if (value.StartsWith("/") == false)
                    throw new ArgumentException("PDF names must start with /.");

                this.nameString = value;
            }
        }

        /// <summary>
        /// Returns string representation of the object.
        /// </summary>
        /// <returns>String representing value of the object.</returns>
        public override string ToString()
        {
            return this.nameString;
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            // The stored text is put through ProcessScript before it is written.
            PdfSyntaxWriter.WriteText(output.DocumentStream, PdfSyntax.EscapeName(this.nameString, true));
        }

        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            PdfCosName name = objectToMatch as PdfCosName;

            if (name == null)
                return false;

            return name.Value == this.Value;
        }

        internal override PdfCosObject Clone()
        {
            return new PdfCosName(this.nameString);
        }

        public override bool Equals(object obj)
        {
            PdfCosName cn = obj as PdfCosName;

            if (cn == null)
            {
                return false;
            }

            // CompareTo compares with the current culture; GetHashCode uses ordinal hashing.
            return this.nameString.CompareTo(cn.Value) == 0;
        }

        public override int GetHashCode()
        {
            return this.nameString.GetHashCode();
        }
    }
}
