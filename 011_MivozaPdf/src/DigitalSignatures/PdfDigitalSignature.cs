/*
 * Wraps a given COS dictionary in a SignatureDictionary and exposes Location, Reason, Name and
 * ContactInfo as strings. Missing keys read as "", and assigning null stores null under the key.
 * Three internal properties forward the dictionary's ContentsIndex, ByteRangeIndex and
 * SaveObjectNameIndex without caching them. Another internal property holds a separate integer.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.DigitalSignatures {
	public class PdfDigitalSignature : PdfCosObject {
		private SignatureDictionary rootCaption;
        /// <summary>
        /// Starts at 4 and changes only through OpenPage.
        /// </summary>
        private int syncObjectToken = 4;

        internal PdfDigitalSignature(PdfCosDictionary logID) {
        	this.rootCaption = new SignatureDictionary(logID);
            // The wrapper is marked clean straight after construction, so wrapping alone does not
            // count as a change.
            this.rootCaption.IsDirty = false;
		}

        internal SignatureDictionary ClearControl {
            get {
                return this.rootCaption;
            }
        }

        internal int OpenPage {
            get {
                return this.syncObjectToken;
            }
            set {
                this.syncObjectToken = value;
            }
        }

        internal long ReplaceForm {
            get {
                return this.rootCaption.ContentsIndex;
            }
        }

        internal long SortMethod {
            get {
                return this.rootCaption.ByteRangeIndex;
            }
        }

        internal long CloseNode {
            get {
                return this.rootCaption.SaveObjectNameIndex;
            }
        }

        public string Location {
        	get {
                return this.rootCaption.GetKeyValueAsString(PdfNames.Location, "");  
        	} 
        	set {
                // Null is stored as null under the key, not as an empty COS string.
                this.rootCaption[PdfNames.Location] = value != null ? new PdfCosString(value) : null;
        	}
        }

        public string Reason {
            get {
                return this.rootCaption.GetKeyValueAsString(PdfNames.Reason, "");  
            }
            set {
                this.rootCaption[PdfNames.Reason] = value != null ? new PdfCosString(value) : null;
            }
        }

        public string Name {
            get {
                return this.rootCaption.GetKeyValueAsString(PdfNames.Name, "");  
            }
            set {
                this.rootCaption[PdfNames.Name] = value != null ? new PdfCosString(value) : null;
            }
        }

        public string ContactInfo {
            get {
                return this.rootCaption.GetKeyValueAsString(PdfNames.ContactInfo, "");  
            }
            set {
                this.rootCaption[PdfNames.ContactInfo] = value != null ? new PdfCosString(value) : null;
            }
        }
    }
}
