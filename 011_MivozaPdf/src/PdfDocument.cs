/*
 * The base class for documents. It owns a PdfFile whose trailer dictionary backs both
 * CosDictionary and the DSS entry. It keeps a 16-byte ID that InitDocument fills. Every Save
 * overload ends in the virtual three-argument one, with a null handler and no object compression
 * as defaults, which passes the ID to WriteDocument.
 */
using System;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Security;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf {
    public abstract class PdfDocument {
        protected PdfFile pdfFile;
        protected byte[] id;
        protected PdfSecurityHandler securityHandler;
        protected PdfDocumentSecurityStore documentSecurityStore;

        protected PdfDocument() {
            // Only the file is created here, and id stays null until InitDocument runs.
            this.pdfFile = new PdfFile();
        }

        internal PdfFile PdfFile {
            get {
            	return this.pdfFile;
            }
        }

        public PdfCosDictionary CosDictionary {
        	get {  
        		return this.pdfFile.TrailerDictionary;  
        	}
        }

        public byte[] ID {
        	get {
        		return this.id;
        	}
        }

        public PdfSecurityHandler SecurityHandler {
        	get {
        		return this.securityHandler;
        	}
        }

        /// <summary>
        /// Gets or sets the PdfDocumentSecurityStore object.
        /// </summary>
        public PdfDocumentSecurityStore DocumentSecurityStore {
            get {
                return this.documentSecurityStore;
            }
            set {
                // Keeps the trailer's /DSS entry in step with the store: null writes null,
                // otherwise the store's dictionary is written.
                this.documentSecurityStore = value;
                if (this.documentSecurityStore == null) {
                    this.pdfFile.TrailerDictionary[PdfNames.DSS] = null;
                }
                else {
                    this.pdfFile.TrailerDictionary[PdfNames.DSS] = this.documentSecurityStore.DisconnectEditor;
                }
            }
        }

        protected virtual void InitDocument(PdfFile file) {
            // Fills 16 bytes with values from 0 to 255, since the upper bound of Next is
            // exclusive. The file parameter is not read here.
            Random random = new Random();
            id = new byte[16];

            for (int i = 0; i < id.Length; i++)  {
                id[i] = (byte)random.Next(256);
            }
        }

        /// <summary>
        /// An empty hook that derived documents can override.
        /// </summary>
        protected virtual void UpdateFileAttachments() {
        }

        public void Save(Stream stream) {
            this.Save(stream, null);
        }

        public void Save(Stream stream, PdfSecurityHandler securityHandler) {
            this.Save(stream, securityHandler, false);
        }

        public void Save(Stream stream, bool enableObjectCompression) {
            this.Save(stream, null, enableObjectCompression);
        }

        public virtual void Save(Stream stream, PdfSecurityHandler securityHandler, bool enableObjectCompression) {
            // The handler passed in is used, not the securityHandler field.
            this.pdfFile.WriteDocument(stream, this.id, securityHandler, enableObjectCompression);
        }
    }
}
