using System;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.DigitalSignatures {   
    /// <summary>
    /// Represents the document security store item. May contain certificate, ocsp, or crl.
    /// </summary>
    public class PdfDocumentSecurityStoreItem {
        /// <summary>
        /// Stream that holds the item's bytes; it is placed directly in the store's arrays.
        /// </summary>
        private PdfCosStream certificate;

        /// <summary>
        /// Initializes a new instance of the PdfDocumentSecurityStoreItem class.
        /// </summary>
        /// <param name="data">Data of the PdfDocumentSecurityStoreItem object.</param>
        public PdfDocumentSecurityStoreItem(byte[] data) {
            // Null data is rejected; an empty array is accepted and yields an empty stream.
            if (data == null) {
                throw new ArgumentNullException("data");
            }

            this.certificate = new PdfCosStream();
            this.certificate.InternalStream = new PdfBlockStream();
            this.certificate.InternalStream.Write(data, 0, data.Length);
            // The written bytes pass through FlateEncode and the stream is tagged FlateDecode, so
            // the stored form is the encoded one and Data decodes it back.
            this.certificate.InternalStream = StreamFilters.FlateEncode(this.certificate.InternalStream);
            this.certificate[PdfNames.Filter] = PdfNames.FlateDecode;
        }

        internal PdfDocumentSecurityStoreItem(PdfCosStream cosCertificate) {
            this.certificate = cosCertificate;
        }

        internal PdfCosStream DisableActivator {
            get {
                return this.certificate;
            }
        }

        /// <summary>
        /// Gets the data of the PdfDocumentSecurityStoreItem object.
        /// </summary>
        public Stream Data {
            get {
                return this.certificate.DecodedStream;
            }
        }
    }
}
