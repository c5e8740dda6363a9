using System;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Represents PDF COS null value object.
    /// </summary>
    public class PdfCosNull : PdfCosObject
    {
        /// <summary>
        /// Creates new instance of PdfCosNull.
        /// </summary>
        public PdfCosNull()
        {
            this.type = PdfCosObjectType.Null;
        }

        /// <summary>
        /// Created on first use; it has no state, so sharing it has no effect.
        /// </summary>
        private static PdfCosNull _null;

        /// <summary>
        /// Gets cached null value PdfCosNull object.
        /// </summary>
        internal static PdfCosNull Null
        {
            get
            {
                if (_null == null)
                    _null = new PdfCosNull();

                return _null;
            }
        }

        /// <summary>
        /// Returns string representation of the object.
        /// </summary>
        /// <returns>String representing value of the object.</returns>
        public override string ToString()
        {
            return "null";
        }

        internal override void Save(SaveContext output,long objectIndex)
        {
            PdfSyntaxWriter.WriteText(output.DocumentStream, "null");
        }

        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            PdfCosNull n = objectToMatch as PdfCosNull;

            // Any null matches any other null.
            return n != null;
        }
    }
}
