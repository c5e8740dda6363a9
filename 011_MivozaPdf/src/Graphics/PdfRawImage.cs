/*
 * Creates an image XObject from a caller-supplied stream of image bytes, stores them
 * Flate-compressed, and exposes the /Width and /Height entries of its dictionary as integers.
 */
using System;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    public class PdfRawImage : PdfImage
    {
        public PdfRawImage(Stream stream)
        {
            this.Initialize(stream);
        }

        private void Initialize(Stream stream)
        {
            // The stream passes through Pcl.StreamFilters.FlateEncode before being stored.
            this.ImageObject.InternalStream = Pcl.StreamFilters.FlateEncode(stream);
            // The /Filter entry tells a PDF reader to inflate the stored bytes, matching the
            // compression applied just above.
            this.ImageObject[PdfNames.Filter] = PdfNames.FlateDecode;
        }

        public override int Width
        {
            get
            {
                // A missing /Width entry reads as 0. The setter rejects zero and negative values,
                // so a width of 0 can only come from an absent entry.
                return (int)this.ImageObject.GetKeyValueAsInteger("/Width", 0);
            }
            set
            {
                if (value <= 0)
                {
                    throw new ArgumentOutOfRangeException("Width", "Width cannot be less than or equal to zero.");
                }
                this.ImageObject[PdfNames.Width] = new PdfCosNumber(value);
            }
        }

        public override int Height
        {
            get
            {
                return (int)this.ImageObject.GetKeyValueAsInteger("/Height", 0);
            }
            set
            {
                if (value <= 0)
                {
                    throw new ArgumentOutOfRangeException("Height", "Height cannot be less than or equal to zero.");
                }
                this.ImageObject[PdfNames.Height] = new PdfCosNumber(value);
            }
        }
    }
}
