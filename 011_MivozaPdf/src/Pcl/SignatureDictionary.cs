using System;
using System.Collections.Generic;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Core.Primitives;
using Mivoza.Pdf.DigitalSignatures;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    internal class SignatureDictionary : PdfCosDictionaryContainer
    {
        private PdfDigitalSignature _digitalSignature;
        private long contentsIndex;
        private long byteRangeIndex;
        private long saveObjectNameIndex;


        /// <summary>
        /// The signature is only stored here; Save fills in the dictionary.
        /// </summary>
        internal SignatureDictionary(PdfDigitalSignature digitalSignature)
        {
            this._digitalSignature = digitalSignature;
        }


        internal SignatureDictionary(PdfCosDictionary dictionary)
        {
            string[] keys = dictionary.Keys;

            foreach (string key in keys)
            {
                // Every entry is copied through Clean, so this stream does not share the
                // dictionary's values.
                this[key] = dictionary[key].Clone();
            }

            PdfCosString str = dictionary[PdfNames.Contents] as PdfCosString;

            string hexContents;

            if (str != null)
            {
                // The existing Contents is kept as raw hex text so that it is written unchanged
                // and not as an encoded string.
                hexContents = PdfStringHelper.ToHexString(str.BinaryValue);

                this[PdfNames.Contents] = new RawText(hexContents);
            }

            // Fixed-width blank brackets keep room for the byte ranges, which are written in place
            // at ByteRangeIndex after saving.
            this[PdfNames.ByteRange] = new RawText("[                                ]"); // placeholder for signature.
        }

        internal long ContentsIndex
        {
            get { return this.contentsIndex; }
            set { this.contentsIndex = value; }
        }

        internal long ByteRangeIndex
        {
            get { return this.byteRangeIndex; }
            set { this.byteRangeIndex = value; }
        }

        internal long SaveObjectNameIndex
        {
            get { return this.saveObjectNameIndex; }
            set { this.saveObjectNameIndex = value; }
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            // 4096 zero bytes give 8192 hex characters of room for the signature, which must fit
            // in that space.
            int streamLength = 4096;

            string emptyStr = PdfStringHelper.ToHexString(new byte[streamLength]);

            // Save always replaces Contents, including the value copied by the constructor.
            this[PdfNames.Contents] = new RawText(emptyStr); // placeholder for signature.

            // The cross-reference entry records where this object begins in the stream.
            output.ObjectOffsets[this.ObjectNumber] = output.DocumentStream.Position;
            
            PdfSyntaxWriter.WriteIntegers(output.DocumentStream, this.ObjectNumber);
            PdfSyntaxWriter.WriteText(output.DocumentStream, "0 obj\n");
            PdfSyntaxWriter.WriteText(output.DocumentStream, "<<\n");

            foreach (KeyValuePair<PdfCosName, PdfCosObject> p in this.Items)
            {
                PdfCosDictionaryContainer dic = p.Value as PdfCosDictionaryContainer;

                if (dic != null)
                {
                    PdfSyntaxWriter.WriteText(output.DocumentStream, p.Key.Value + " ");
                    PdfSyntaxWriter.WriteIntegers(output.DocumentStream, dic.ObjectNumber);
                    PdfSyntaxWriter.WriteText(output.DocumentStream, "0 R\n");
                }
                else
                {
                    PdfSyntaxWriter.WriteText(output.DocumentStream, p.Key.Value + " ");

                    // Positions are taken after the key and its space and before the value, so
                    // they point at the value to overwrite later.
                    if (p.Key.Equals(PdfNames.ByteRange) == true)
                        this.byteRangeIndex = output.DocumentStream.Position;

                    if (p.Key.Equals(PdfNames.Contents) == true)
                        this.contentsIndex = output.DocumentStream.Position;

                    p.Value.Save(output, objectIndex);

                    // End position of the Contents value; together with contentsIndex it marks the
                    // gap left out of the signed range.
                    if (p.Key.Equals(PdfNames.Contents) == true)
                        this.saveObjectNameIndex = output.DocumentStream.Position;
                }
            }

            PdfSyntaxWriter.WriteText(output.DocumentStream, ">>");

            PdfSyntaxWriter.WriteText(output.DocumentStream, "\nendobj\r\n");
        }
    }

}
