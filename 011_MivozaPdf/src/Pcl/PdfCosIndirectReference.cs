/*
 * Represents a PDF indirect reference as an object number plus a generation. Serialize renders it
 * as text like "12 0 R", Save writes the same tokens to the document stream, and references are
 * matched to others by both numbers.
 */
using System.Globalization;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Pcl
{
    internal class PdfCosIndirectReference : PdfCosObject
    {
        private long value;
        private int generation;

        public PdfCosIndirectReference()
        {
            // The parameterless constructor leaves both numbers at zero until the properties are
            // set.
            this.type = PdfCosObjectType.IndirectReference;
        }

        public PdfCosIndirectReference(int objectNumber, int generationNumber)
            : this()
        {
            this.value = objectNumber;
            this.generation = generationNumber;
        }

        public long RefValue
        {
            get { return this.value; }
            set { this.value = value; }
        }

        public int Generation
        {
            get { return this.generation; }
            set { this.generation = value; }
        }

        /// <summary>
        /// Returns object value.
        /// </summary>
        public virtual string Serialize()
        {
            // Invariant culture keeps locale group separators out of the numbers, so object 1234
            // with generation 0 yields "1234 0 R".
            return string.Format(CultureInfo.InvariantCulture, "{0} {1} R", this.value, this.generation);
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            PdfSyntaxWriter.WriteIntegers(output.DocumentStream, this.value, this.generation);
            PdfSyntaxWriter.WriteText(output.DocumentStream, "R");
        }

        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            PdfCosIndirectReference iref = objectToMatch as PdfCosIndirectReference;

            // A null argument or any non-reference object never matches.
            if (iref == null)
                return false;

            return iref.RefValue == this.RefValue && iref.Generation == this.Generation;
        }
    }
}
