using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Keeps an arbitrary object with it; whatever is stored, it is always written as the keyword
    /// null.
    /// </summary>
    internal class PclCosNull : PdfCosObject
    {
        private object savedObj;

        internal PclCosNull()
        {
        }
        internal PclCosNull(object saveObj)
        {
            this.savedObj = saveObj;
        }

        internal object PdfObject
        {
            get
            {
                return this.savedObj;
            }
            set
            {
                this.savedObj = value;
            }
        }

        public virtual string Serialize()
        {
            return "null";
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            PdfSyntaxWriter.WriteText(output.DocumentStream, "null");
        }
    }
}
