/*
 * Writes a marked-content operator whose only operand is a tag name, producing the tag, a space
 * and the BMC keyword.
 */
using System;
using Mivoza.Pdf.Core.Cos;
using System.IO;

namespace Mivoza.Pdf.Graphics.Operators
{
    public class PdfBeginMarkedContentOperator : PdfContentStreamOperator
    {
        public PdfBeginMarkedContentOperator() : base(PdfContentStreamOperatorType.BeginMarkedContent)
        {
        }

        public PdfBeginMarkedContentOperator(PdfCosName tag) : base(PdfContentStreamOperatorType.BeginMarkedContent)
        {
            this.tag = tag;
        }

        private PdfCosName tag;

        public PdfCosName Tag
        {
            get
            {
                return this.tag;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Tag");
                }

                this.tag = value;
            }
        }

        /// <summary>
        /// With a null tag, only the bare BMC keyword is written. The tag can still be null here
        /// because the constructors, unlike the Tag setter, do not reject null.
        /// </summary>
        internal override void WriteTo(Stream stream)
        {
            if (this.tag != null)
            {
                Pcl.PdfSyntaxWriter.WriteText(stream, this.tag.Value);
                stream.WriteByte(32);
            }

            base.WriteTo(stream);
        }
    }
}
