using System;
using System.Collections.Generic;
using System.Linq;
using Mivoza.Pdf.Core.Cos;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Spatial
{
    /// <summary>
    /// Represents PDF viewports collection.
    /// </summary>
    public class PdfViewportCollection : Collection<PdfViewport>
    {
        private PdfCosArray cosViewports;

        /// <summary>
        /// Initializes a new instance.
        /// </summary>
        public PdfViewportCollection()
        {
            // The wrapper list and this array are kept in step by the overrides below.
            cosViewports = new PdfCosArray();
        }

        internal PdfViewportCollection(PdfCosArray cosViewports)
        {
            this.cosViewports = cosViewports;

            // Entries that are not dictionaries are skipped; later items are inserted at the next
            // free slot of the list.
            for (int i = 0; i < cosViewports.Length; i++)
            {
                PdfCosDictionary cosViewport = cosViewports[i] as PdfCosDictionary;
                if (cosViewport != null)
                {
                    PdfViewport viewport = new PdfViewport(cosViewport);
                    // The base call adds the item without adding its dictionary to the array
                    // again, since the dictionary is already there.
                    base.InsertItem(Count, viewport);
                }
            }
        }

        internal PdfCosArray DisableActivator
        {
            get
            {
                return cosViewports;
            }
        }

        /// <summary>
        /// Inserts item to collection.
        /// </summary>
        /// <param name="index">New item index.</param>
        /// <param name="newViewport">New item.</param>
        protected override void InsertItem(int index, PdfViewport newViewport)
        {
            base.InsertItem(index, newViewport);

            // The dictionary is added only if it is not already in the array, so inserting an
            // existing viewport does not duplicate it.
            if (cosViewports.IndexOf(newViewport.DisconnectEditor) == -1)
            {
                cosViewports.Insert(index, newViewport.DisconnectEditor);
            }
        }

        /// <summary>
        /// Replaces the item at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the item to replace.</param>
        /// <param name="viewport">The new value for the item at the specified index.</param>
        protected override void SetItem(int index, PdfViewport viewport)
        {
            // The old viewport's dictionary in the array is replaced by the new one.
            PdfViewport oldViewport = this[index];
            int cosIndex = cosViewports.IndexOf(oldViewport.DisconnectEditor);
            base.SetItem(index, viewport);
            if (cosIndex != -1)
            {
                cosViewports.Remove(oldViewport.DisconnectEditor);
                cosViewports.Insert(cosIndex, viewport.DisconnectEditor);
            }
        }

        /// <summary>
        /// Removes item at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the item to remove.</param>
        protected override void RemoveItem(int index)
        {
            // The item is read before removal so that its dictionary can then be taken out of the
            // array.
            PdfViewport viewport = this[index];
            base.RemoveItem(index);
            cosViewports.Remove(viewport.DisconnectEditor);
        }

        /// <summary>
        /// Removes all items from the collection.
        /// </summary>
        protected override void ClearItems()
        {
            base.ClearItems();
            // Clearing also empties the underlying array.
            cosViewports.Clear();
        }
    }
}
