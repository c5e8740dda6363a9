using System;
using System.Globalization;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Represents PDF COS number.
    /// </summary>
    public class PdfCosNumber : PdfCosObject
    {
        private double number;

        /// <summary>
        /// Creates new instance of PdfCosNumber.
        /// </summary>
        public PdfCosNumber()
        {
            this.type = PdfCosObjectType.Number;
        }

        /// <summary>
        /// Creates new instance of PdfCosNumber.
        /// </summary>
        /// <param name="value">Number value.</param>
        public PdfCosNumber(double value)
            : this()
        {
            this.number = value;
        }

        /// <summary>
        /// Gets or sets value of the number.
        /// </summary>
        public double Value
        {
            get { return this.number; }
            set
            {
                this.number = value;
            }
        }

        /// <summary>
        /// Returns string representation of the object.
        /// </summary>
        /// <returns>String representing value of the object.</returns>
        public override string ToString()
        {
            // Up to nine decimals with trailing zeros left out: 1.5 gives "1.5" and 2.0 gives "2".
            return this.number.ToString("0.#########", CultureInfo.InvariantCulture);
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            PdfSyntaxWriter.WriteReals(output.DocumentStream, this.number);
        }

        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            PdfCosNumber n1 = objectToMatch as PdfCosNumber;

            if (n1 == null)
                return false;

            // Exact double comparison, so NaN never matches itself.
            return n1.Value == this.Value;
        }

        internal override PdfCosObject Clone()
        {
            return new PdfCosNumber(this.number);
        }


        public override bool Equals(object obj)
        {
            PdfCosNumber cn = obj as PdfCosNumber;

            if (cn == null)
            {
                return false;
            }

            return this.number == cn.Value;
        }

        public override int GetHashCode()
        {
            return this.number.GetHashCode();
        }
    }
}
