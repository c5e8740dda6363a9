/*
 * Serialises an inline image as a BI … ID … EI sequence in a content stream. The image dictionary
 * entries come first, one key and value per line, followed by the raw image bytes. Values go
 * through the library's COS save routine, except dictionary containers, which are written as
 * indirect references.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core.Cos;
using System.IO;

namespace Mivoza.Pdf.Graphics.Operators
{
    public class PdfBeginImageDataOperator : PdfContentStreamOperator
    {
        public PdfBeginImageDataOperator() : base(PdfContentStreamOperatorType.BeginImageData)
        {
        }

        /// <summary>
        /// Stores both arguments as given. Unlike the ImageDictionary setter, this constructor
        /// accepts a null dictionary, and in that case WriteTo emits nothing.
        /// </summary>
        public PdfBeginImageDataOperator(PdfCosDictionary imageDictionary, byte[] imageData) : base(PdfContentStreamOperatorType.BeginImageData)
        {
            this.imageDictionary = imageDictionary;
            this.imageData = imageData;
        }

        private PdfCosDictionary imageDictionary;

        public PdfCosDictionary ImageDictionary
        {
            get
            {
                return this.imageDictionary;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("ImageDictionary");
                }

                this.imageDictionary = value;
            }
        }

        private byte[] imageData;

        public byte[] ImageData
        {
            get
            {
                return this.imageData;
            }
            set
            {
                this.imageData = value;
            }
        }

        /// <summary>
        /// Does not call the base WriteTo, because this method writes the whole inline image,
        /// including its BI, ID and EI keywords. When no dictionary is set, nothing at all is
        /// written.
        /// </summary>
        internal override void WriteTo(Stream stream)
        {
            if (this.imageDictionary != null)
            {
                Pcl.PdfSyntaxWriter.WriteText(stream, "BI\n");

                Pcl.SaveContext lineConverter = new Pcl.SaveContext(0, stream, new Pcl.PdfNoSecurityHandler(), false);

                foreach (KeyValuePair<PdfCosName, PdfCosObject> entry in this.imageDictionary.Items)
                {
                    Pcl.PdfSyntaxWriter.WriteText(stream, entry.Key.Value);

                    stream.WriteByte(32);

                    // A dictionary container is written as a reference made of its object number
                    // followed by 0 R, instead of being written inline.
                    if (entry.Value is PdfCosDictionaryContainer)
                    {
                        Pcl.PdfSyntaxWriter.WriteIntegers(stream, new long[] { ((PdfCosDictionaryContainer)entry.Value).ObjectNumber });
                        Pcl.PdfSyntaxWriter.WriteText(stream, "0 R");
                    }
                    else
                    {
                        entry.Value.Save(lineConverter, 0);
                    }

                    stream.WriteByte(10);
                }

                Pcl.PdfSyntaxWriter.WriteText(stream, "ID\n");

                stream.Write(this.imageData, 0, this.imageData.Length);

                // The newline after the raw bytes separates the data from the EI keyword.
                stream.WriteByte(10);

                Pcl.PdfSyntaxWriter.WriteText(stream, "EI\n");
            }
        }
    }

}
