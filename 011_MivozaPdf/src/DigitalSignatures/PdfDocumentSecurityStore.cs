using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.DigitalSignatures {   
    /// <summary>
    /// Represents the document security store. May contain certificates, ocsps, and crls.
    /// </summary>
    public class PdfDocumentSecurityStore {
        /// <summary>
        /// Backing dictionary; the three collections must stay bound to its arrays for edits to
        /// reach the file.
        /// </summary>
        private PdfCosDictionary documentSecurityStore;
        private PdfDocumentSecurityStoreItemCollection certs;
        private PdfDocumentSecurityStoreItemCollection ocsps;
        private PdfDocumentSecurityStoreItemCollection crls;

        /// <summary>
        /// Initializes a new instance of the PdfDocumentSecurityStore class.
        /// </summary>
        public PdfDocumentSecurityStore() {
            // A new store starts with only its Type entry, so all three collections stay null
            // until assigned.
            this.documentSecurityStore = new PdfCosDictionaryContainer();
            this.documentSecurityStore[PdfNames.Type] = PdfNames.DSS;
        }

        /// <summary>
        /// Initializes a new instance of the PdfDocumentSecurityStore class.
        /// </summary>
        public PdfDocumentSecurityStore(PdfCosDictionary cosDocumentSecurityStore) {
            this.documentSecurityStore = cosDocumentSecurityStore;
            PdfCosArray cosCerts = cosDocumentSecurityStore[PdfNames.Certs] as PdfCosArray;

            // Each collection is created only when its array is present, so its property may
            // return null for a loaded store.
            if (cosCerts != null) {
                this.certs = new PdfDocumentSecurityStoreItemCollection(cosCerts);
            }

            PdfCosArray cosOcsps = cosDocumentSecurityStore[PdfNames.OCSPs] as PdfCosArray;

            if (cosOcsps != null) {
                this.ocsps = new PdfDocumentSecurityStoreItemCollection(cosOcsps);
            }

            PdfCosArray cosCrls = cosDocumentSecurityStore[PdfNames.CRLs] as PdfCosArray;

            if (cosCrls != null) {
                this.crls = new PdfDocumentSecurityStoreItemCollection(cosCrls);
            }
        }

        internal PdfCosDictionary DisconnectEditor {
            get {
                return this.documentSecurityStore;
            }
        }

        /// <summary>
        /// Gets or sets a PdfDocumentSecurityStoreItemCollection that contains certificates of the PKI objects such as CRLs, OCSPs, and DSS dictionaries. 
        /// </summary>
        public PdfDocumentSecurityStoreItemCollection Certificates {
            get {
                return this.certs;
            }
            set {
                this.certs = value;
                // Assigning null removes the key; otherwise the collection's own array is placed
                // in the dictionary so later edits to the collection show up there.
                if (this.certs == null)
                {   
                    this.documentSecurityStore[PdfNames.Certs] = null; 
                }
                else
                {
                    this.documentSecurityStore[PdfNames.Certs] = this.certs.DisableActivator;
                }
            }
        }

        /// <summary>
        /// Gets or sets a PdfDocumentSecurityStoreItemCollection that contains OCSPs.
        /// </summary>
        public PdfDocumentSecurityStoreItemCollection OCSPs {
            get {
                return this.ocsps;
            }
            set {
                this.ocsps = value;
                if (this.ocsps == null) {
                    this.documentSecurityStore[PdfNames.OCSPs] = null;
                }
                else {
                    this.documentSecurityStore[PdfNames.OCSPs] = this.ocsps.DisableActivator;
                }
            }
        }

        /// <summary>
        /// Gets or sets a PdfDocumentSecurityStoreItemCollection that contains CRLs.
        /// </summary>
        public PdfDocumentSecurityStoreItemCollection CertificateRevocationLists {
            get {
                return this.crls;
            }
            set {
                this.crls = value;
                if (this.crls == null) {
                    this.documentSecurityStore[PdfNames.CRLs] = null;
                }
                else {
                    this.documentSecurityStore[PdfNames.CRLs] = this.crls.DisableActivator;
                }
            }
        }
    }
}
