/*
 * Writes a marked-content operator that takes a tag and a property list, in the order tag,
 * properties, BDC. The Properties setter limits that operand to a COS name or a COS dictionary,
 * and it is serialised through the library's COS save routine.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core.Cos;
using System.IO;

namespace Mivoza.Pdf.Graphics.Operators
{
    public class PdfBeginMarkedContentPropertyListOperator : PdfContentStreamOperator
    {
        public PdfBeginMarkedContentPropertyListOperator() : base(PdfContentStreamOperatorType.BeginMarkedContentPropertyList)
        {
        }

        /// <summary>
        /// Stores both values unchecked, so it bypasses the null and type checks done by the Tag
        /// and Properties setters.
        /// </summary>
        public PdfBeginMarkedContentPropertyListOperator(PdfCosName tag, PdfCosObject properties) : base(PdfContentStreamOperatorType.BeginMarkedContentPropertyList)
        {
            this.tag = tag;
            this.properties = properties;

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

        private PdfCosObject properties;

        public PdfCosObject Properties
        {
            get
            {
                return this.properties;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Properties");
                }

                // Any other COS type, such as a number or an array, throws here; null was already
                // rejected just above.
                if (value.Type != PdfCosObjectType.Name && value.Type != PdfCosObjectType.Dictionary)
                {
                    throw new ArgumentOutOfRangeException("Properties", "Properties must be either a COS name or a COS dictionary.");
                }

                this.properties = value;
            }
        }

        /// <summary>
        /// Each operand is skipped when null, so the output can shrink to the bare BDC keyword.
        /// Every operand that is written is followed by a single space.
        /// </summary>
        internal override void WriteTo(Stream stream)
        {
            if (this.tag != null)
            {
                Pcl.PdfSyntaxWriter.WriteText(stream, this.tag.Value);
                stream.WriteByte(32);
            }

            if (this.properties != null)
            {
                Pcl.SaveContext lineConverter = new Pcl.SaveContext(0, stream, new Pcl.PdfNoSecurityHandler(), false);

                this.properties.Save(lineConverter, 0);

                stream.WriteByte(32);
            }

            base.WriteTo(stream);
        }
    }
}
