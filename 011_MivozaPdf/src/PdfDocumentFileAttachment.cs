/*
 * Builds an attachment from a chain of objects. The FileSpecification holds the file name, the
 * description and a dictionary with /AFRelationship. Its QuoteOptions is an EmbeddedFileDictionary
 * whose BuildNode is an EmbeddedFile, and that holds the bytes, MIME type, creation date and
 * modification date. Getters return null or DateTime.MinValue when a link is missing, and setters
 * first create any missing link. A separate COS string copies the file name for NameKey.
 */
using System;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf {   
    /// <summary>
    /// Represents a file attachment in the document. File attachment are stored in the document level.
    /// </summary>
    public class PdfDocumentFileAttachment {
        /// <summary>
        /// The root of the chain. Every property other than NameKey reads or writes through it.
        /// </summary>
        private FileSpecification fileSpec;
        /// <summary>
        /// Updated together with the spec by the FileName setter. The loading constructor starts it
        /// empty even when the spec already has a name.
        /// </summary>
        private PdfCosString cosFile;

        /// <summary>
        /// Initializes a new instance of the PdfDocumentFileAttachment class.
        /// </summary>
        public PdfDocumentFileAttachment() {
            // The chain is built bottom-up before any property touches it.
            EmbeddedFile invoker = new EmbeddedFile();
            EmbeddedFileDictionary serializer = new EmbeddedFileDictionary();
            serializer.BuildNode = invoker;
            this.fileSpec = new FileSpecification();
            this.fileSpec.QuoteOptions = serializer; 
            // The default is written explicitly, so a new attachment always carries
            // /AFRelationship with the value /Unspecified.
            this.RelationshipToOwner = PdfFileAttachmentRelationship.Unspecified;
            this.cosFile = new PdfCosString();
            // The time is captured once, so both dates are exactly equal.
            DateTime now = DateTime.Now;
            this.CreationDate = now;
            this.ModifyDate = now;
        }

        /// <summary>
        /// Loaded attachments keep their stored dates; only missing dates are filled with the
        /// current time on construction.
        /// </summary>
        internal PdfDocumentFileAttachment(PdfCosDictionary logID) {    
            this.cosFile = new PdfCosString();
            // If the loaded spec has no embedded file, the date getters return MinValue and the
            // setters then build the chain, leaving an empty EmbeddedFile.
            this.fileSpec = new FileSpecification(logID);
            DateTime now = DateTime.Now;
            if (this.CreationDate == DateTime.MinValue) {
                this.CreationDate = now;
            }
            if (this.ModifyDate == DateTime.MinValue) {
                this.ModifyDate = now;
            }
        }

        /// <summary>
        /// Initializes a new instance of the PdfDocumentFileAttachment class.
        /// </summary>
        /// <param name="fileData">File attachment data.</param>
        public PdfDocumentFileAttachment(byte[] fileData)
            : this() {
            // this() runs first. The Payload setter then overwrites both dates with new
            // DateTime.Now calls, which can differ slightly from each other.
            this.Payload = fileData;
        }

        internal FileSpecification FileSpecification {
            get {
                return this.fileSpec;
            }
            set {
                this.fileSpec = value;
            }
        }

        internal PdfCosString NameKey {
            get {
                return this.cosFile;
            }
            set {
                this.cosFile = value;
            }
        }

        /// <summary>
        /// Gets or sets the PdfFileAttachmentRelationship value. 
        /// </summary>
        public PdfFileAttachmentRelationship RelationshipToOwner {
            get {
                PdfFileAttachmentRelationship relationship = PdfFileAttachmentRelationship.Unspecified;
                // A missing key defaults to "/Unspecified", and unrecognised names also map to
                // Unspecified.
                string name = this.fileSpec.DisconnectDockingPane.GetKeyValueAsString("/AFRelationship", "/Unspecified");
                if (name == "/Source") {
                    relationship = PdfFileAttachmentRelationship.Source;
                }
                else if (name == "/Data") {
                    relationship = PdfFileAttachmentRelationship.Data;
                }
                else if (name == "/Alternative") {
                    relationship = PdfFileAttachmentRelationship.Alternative;
                }
                else if (name == "/Supplement") {
                    relationship = PdfFileAttachmentRelationship.Supplement;
                }
                return relationship;
            }
            set {
                // The enum member's name with a slash added is stored, for example Supplement
                // becomes "/Supplement".
                this.fileSpec.DisconnectDockingPane["/AFRelationship"] = new PdfCosName("/" + value.ToString());
            }
        }

        /// <summary>
        /// Gets or sets the file attachment data.
        /// </summary>
        public byte[] Payload {
            get {
                byte[] fileData = null;
                // Returns null if any link of the chain is missing.
                if (this.fileSpec != null && this.fileSpec.QuoteOptions != null &&
                    this.fileSpec.QuoteOptions.BuildNode != null)
                {
                    fileData = this.fileSpec.QuoteOptions.BuildNode.DisconnectDockingPane;
                }

                return fileData;
            }
            set {
                // Null is rejected, and an empty array is accepted.
                if (value == null) {
                    throw new ArgumentNullException("Data");
                }

                if (this.fileSpec == null) {
                    this.fileSpec = new FileSpecification();
                }
                if (this.fileSpec.QuoteOptions == null) {
                    this.fileSpec.QuoteOptions = new EmbeddedFileDictionary();
                }
                if (this.fileSpec.QuoteOptions.BuildNode == null) {
                    this.fileSpec.QuoteOptions.BuildNode = new EmbeddedFile();
                }

                // A payload write sets both the creation date and the modification date to now,
                // each from its own DateTime.Now call.
                this.fileSpec.QuoteOptions.BuildNode.DisconnectDockingPane = value;
                this.fileSpec.QuoteOptions.BuildNode.DisconnectEditor = DateTime.Now;
                this.fileSpec.QuoteOptions.BuildNode.QuoteOptions = DateTime.Now;
            }
        }

        /// <summary>
        /// Gets or sets the file attachment file name.
        /// </summary>
        public string FileName {
            get {
                return this.fileSpec.BuildNode;
            }
            set {
                // An unchanged name is skipped. Otherwise the spec and the NameKey string both get
                // the new value.
                if (value != this.FileName) {
                    this.fileSpec.BuildNode = value;
                    this.cosFile.Value = value;
                }
            }
        }

        /// <summary>
        /// Gets or sets the file attachment mime type.
        /// </summary>
        public string MimeType {
            get {
                string mimeType = null;
                if (this.fileSpec != null && this.fileSpec.QuoteOptions != null &&
                    this.fileSpec.QuoteOptions.BuildNode != null)
                {
                    // The MIME type is kept on the EmbeddedFile, so it is null whenever the bytes
                    // have no chain.
                    mimeType = this.fileSpec.QuoteOptions.BuildNode.BuildNode;
                }

                return mimeType;
            }
            set {
                if (this.fileSpec == null) {
                    this.fileSpec = new FileSpecification();
                }
                if (this.fileSpec.QuoteOptions == null) {
                    this.fileSpec.QuoteOptions = new EmbeddedFileDictionary();
                }
                if (this.fileSpec.QuoteOptions.BuildNode == null) {
                    this.fileSpec.QuoteOptions.BuildNode = new EmbeddedFile();
                }
           
                // Only the modification date is refreshed, and null is accepted and stored as is.
                this.fileSpec.QuoteOptions.BuildNode.BuildNode = value;
                this.fileSpec.QuoteOptions.BuildNode.QuoteOptions = DateTime.Now;
            }
        }

        /// <summary>
        /// Gets or sets the file attachment description.
        /// </summary>
        public string Description {
            get {
                return this.fileSpec.DisconnectEditor;
            }
            set {
                // This goes through the ModifyDate property, which builds the embedded chain if it
                // is missing, even though the description itself lives on the spec.
                this.fileSpec.DisconnectEditor = value;
                this.ModifyDate = DateTime.Now;
            }
        }

        /// <summary>
        /// Gets or sets the file attachment creation date.
        /// </summary>
        public DateTime CreationDate {
            get {  
                // MinValue marks a missing chain. The loading constructor tests for it to decide
                // whether to fill the date.
                DateTime date = DateTime.MinValue;

                if (this.fileSpec != null && this.fileSpec.QuoteOptions != null &&
                    this.fileSpec.QuoteOptions.BuildNode != null)
                {
                    date = this.fileSpec.QuoteOptions.BuildNode.DisconnectEditor;
                }

                return date;
            }
            set {
                if (this.fileSpec == null) {
                    this.fileSpec = new FileSpecification();
                }
                if (this.fileSpec.QuoteOptions == null) {
                    this.fileSpec.QuoteOptions = new EmbeddedFileDictionary();
                }
                if (this.fileSpec.QuoteOptions.BuildNode == null) {
                    this.fileSpec.QuoteOptions.BuildNode = new EmbeddedFile();
                }

                // The modification date is not touched.
                this.fileSpec.QuoteOptions.BuildNode.DisconnectEditor = value;
            }
        }

        /// <summary>
        /// Gets or sets the file attachment modification date.
        /// </summary>
        public DateTime ModifyDate {
            get {
                DateTime date = DateTime.MinValue;

                if (this.fileSpec != null && this.fileSpec.QuoteOptions != null &&
                    this.fileSpec.QuoteOptions.BuildNode != null)
                {
                    date = this.fileSpec.QuoteOptions.BuildNode.QuoteOptions;
                }

                return date;

            }
            set {
                if (this.fileSpec == null) {
                    this.fileSpec = new FileSpecification();
                }
                if (this.fileSpec.QuoteOptions == null) {
                    this.fileSpec.QuoteOptions = new EmbeddedFileDictionary();
                }
                if (this.fileSpec.QuoteOptions.BuildNode == null) {
                    this.fileSpec.QuoteOptions.BuildNode = new EmbeddedFile();
                }

                // Setting this does not change the creation date.
                this.fileSpec.QuoteOptions.BuildNode.QuoteOptions = value;
            }
        }
    }
}
