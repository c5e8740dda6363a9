using System;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Holds text that is written out exactly as it is, without escaping; used for placeholders
    /// that are overwritten in place later.
    /// </summary>
    internal class RawText : PdfCosObject
    {
        private string blocks;

        internal RawText()
        { 
        }

        internal RawText(string value) : this()
        {
            this.Value = value;
        }

        internal string Value
        {
            get { return this.blocks; }
            set
            {
                // An empty value is refused, so a placeholder always has some width.
                if (value == null || value.Length == 0)
                    throw new ArgumentNullException("Value property cannot be null or empty.");

                this.blocks = value;
            }
        }

        public override string ToString()
        {
            return this.blocks;
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            PdfSyntaxWriter.WriteText(output.DocumentStream, this.ToString());
        }

        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            RawText n = objectToMatch as RawText;

            if (n == null)
                return false;

            return n.Value == this.Value;
        }
    }
}
