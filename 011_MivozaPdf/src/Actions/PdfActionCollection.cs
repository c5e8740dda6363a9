using System;
using Mivoza.Pdf.Core.Cos;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents a collection of PDF actions.
    /// </summary>
    public class PdfActionCollection : Collection<PdfAction>
    {
        PdfCosArray cosArray;
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfActionCollection"/> class.
        /// </summary>
        public PdfActionCollection()
        {
            this.cosArray = new PdfCosArray();
        }
        internal PdfActionCollection(PdfCosArray cosArray)
        {
            this.cosArray = cosArray;
            // Entries that are not dictionaries are skipped, so collection indexes can fall behind
            // array indexes when such entries exist.
            for (int i = 0; i < cosArray.Length; i++)
            {
                PdfCosDictionary cosDictionary = this.cosArray[i] as PdfCosDictionary;
                if (cosDictionary != null)
                {
                    PdfAction action = PdfAction.CreateAction(cosDictionary);
                    // The base insert is called here so the overridden InsertItem does not try to
                    // add the dictionary to the array it was read from.
                    base.InsertItem(this.Count, action);
                }
            }
        }
        internal PdfCosArray DisableActivator
        {
            get { return this.cosArray; }
        }
        /// <summary>
        /// Inserts an item into the collection at the specified index. 
        /// </summary>
        protected override void InsertItem(int index, PdfAction newAction)
        {
            base.InsertItem(index, newAction);
            // The dictionary is only inserted if absent, so adding the same action twice does not
            // duplicate it in the array.
            if (this.cosArray.IndexOf(newAction.CosAction) == -1)
            {
                this.cosArray.Insert(index, newAction.CosAction);
            }
        }
        /// <summary>
        /// Replaces the element at the specified index.
        /// </summary>
        protected override void SetItem(int index, PdfAction action)
        {
            // The old dictionary in the underlying array is replaced by the new one at the same
            // array position.
            PdfAction oldAction = this[index];
            base.SetItem(index, action);
            int cosIndex = oldAction != null ? this.cosArray.IndexOf(oldAction.CosAction) : -1;
            if (cosIndex != -1)
            {
                this.cosArray.Remove(oldAction.CosAction);
            }
            if (action != null)
            {
                if (cosIndex != -1)
                {
                    this.cosArray.Insert(cosIndex, action.CosAction);
                }
                else if (this.cosArray.IndexOf(action.CosAction) == -1)
                {
                    this.cosArray.Insert(index, action.CosAction);
                }
            }
        }
        /// <summary>
        /// Removes the element at the specified index of the collection.
        /// </summary>
        protected override void RemoveItem(int index)
        {
            PdfAction removedAction = this[index];
            base.RemoveItem(index);
            // A null entry has no dictionary, so there is nothing to remove from the array.
            if (removedAction != null)
            {
                this.cosArray.Remove(removedAction.CosAction);
            }
        }
        /// <summary>
        /// Removes all elements from the collection.
        /// </summary>
        protected override void ClearItems()
        {
            base.ClearItems();
            this.cosArray.Clear();
        }
    }
}
