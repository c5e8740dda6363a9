using System.Collections.Generic;

using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Core.Encodings
{
    /// <summary>
    /// The encodings built while a page is read, one per /Encoding entry, so fonts sharing an
    /// entry share the encoding.
    /// </summary>
    public class PdfEncodingCollection
    {
        private readonly Dictionary<PdfCosObject, PdfEncoding> encodings = new Dictionary<PdfCosObject, PdfEncoding>();

        public PdfEncodingCollection()
        {
        }

        /// <summary>
        /// Gets the number of encodings built.
        /// </summary>
        public int Count
        {
            get { return this.encodings.Count; }
        }

        /// <summary>
        /// The encoding of a font's /Encoding entry (null gives StandardEncoding).
        /// </summary>
        internal PdfEncoding GetEncoding(PdfCosObject encodingEntry)
        {
            if (encodingEntry == null)
            {
                return PdfEncoding.Create("");
            }

            PdfEncoding encoding;
            if (!this.encodings.TryGetValue(encodingEntry, out encoding))
            {
                encoding = PdfEncoding.FromEncodingEntry(encodingEntry);
                this.encodings[encodingEntry] = encoding;
            }

            return encoding;
        }
    }
}
