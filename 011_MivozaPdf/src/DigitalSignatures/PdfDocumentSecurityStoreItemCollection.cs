using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.DigitalSignatures {   
    /// <summary>
    /// Represents the PdfDocumentSecurityStoreItem collection.
    /// </summary>
    public class PdfDocumentSecurityStoreItemCollection : Collection<PdfDocumentSecurityStoreItem> {
        /// <summary>
        /// Array mirrored by the collection; every change below is applied to both so the indices
        /// keep matching.
        /// </summary>
        private PdfCosArray cosArray;

        /// <summary>
        /// Initializes a new instance of the PdfDocumentSecurityStoreItemCollection class.
        /// </summary> 
        public PdfDocumentSecurityStoreItemCollection() {
            this.cosArray = new PdfCosArray();
        }

        /// <summary>
        /// Initializes a new instance of the PdfDocumentSecurityStoreItemCollection class.
        /// </summary> 
        internal PdfDocumentSecurityStoreItemCollection(PdfCosArray logID) {
            this.cosArray = logID;

            for (int i = 0; i < logID.Length; i++)
            {
                // Calls the base insert directly so the loaded entries are not inserted into the
                // array a second time.
                base.InsertItem(i, new PdfDocumentSecurityStoreItem(logID[i] as PdfCosStream));
            }
        }

        internal PdfCosArray DisableActivator {
            get {
                return this.cosArray;
            }
        }

        /// <summary>
        /// Inserts an element into the PdfDocumentSecurityStoreItemCollection object at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index at which item should be inserted.</param>
        /// <param name="newItem">The PdfDocumentSecurityStoreItem object to insert.</param>
        protected override void InsertItem(int index, PdfDocumentSecurityStoreItem newItem) {
            // An item already present is ignored silently, and the array is left unchanged too.
            if (this.IndexOf(newItem) == -1) {
                base.InsertItem(index, newItem);
                this.cosArray.Insert(index, newItem.DisableActivator);
            }
        }

        /// <summary>
        /// Sets the value at the specified index.
        /// </summary>
        /// <param name="index">The index to the element to replace.</param>
        /// <param name="newItem">The PdfDocumentSecurityStoreItem object that replaces the element at the given index.</param>
        protected override void SetItem(int index, PdfDocumentSecurityStoreItem newItem) {
            // Unlike insert, set does not check for duplicates.
            base.SetItem(index, newItem);
            this.cosArray[index] = newItem.DisableActivator;
        }

        /// <summary>
        /// Removes the item at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the element to remove.</param>
        protected override void RemoveItem(int index) {
            base.RemoveItem(index);
            this.cosArray.RemoveAt(index);
        }

        /// <summary>
        /// Clears the contents of the PdfDocumentSecurityStoreItemCollection. 
        /// </summary>
        protected override void ClearItems() {
            base.ClearItems();
            this.cosArray.Clear();
        }
	}
}
