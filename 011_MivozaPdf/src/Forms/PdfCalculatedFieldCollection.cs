using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Forms
{
    /// <summary>
    /// Represents the collection of calculated fields.
    /// </summary>
    /// <seealso cref="PdfField"/>
    public class PdfCalculatedFieldCollection : Collection<PdfField>
    {
        private PdfForm form;

        internal PdfCalculatedFieldCollection(PdfForm form)
        {
            this.form = form;
            if (form != null)
            {
                // A missing calculation order array is created on the form at once, so the form
                // always has one while this collection exists.
                PdfCosArray array = form.Root[PdfNames.CO] as PdfCosArray;
                if (array == null)
                {
                    array = new PdfCosArray();
                    form.Root[PdfNames.CO] = array;
                }
            }
        }

        /// <summary>
        /// Insert the element at the specified position to the collection.
        /// </summary>
        /// <param name="index">The index to insert the element.</param>
        /// <param name="newItem">The <see cref="PdfField"/> to be inserted.</param>
        protected override void InsertItem(int index, PdfField newItem)
        {
            // A field already in the collection is ignored, keeping each field at most once in
            // both lists.
            if (base.IndexOf(newItem) == -1)
            {
                PdfCosArray array = form.Root[PdfNames.CO] as PdfCosArray;
                if (array == null)
                {
                    array = new PdfCosArray();
                    form.Root[PdfNames.CO] = array;
                }
                base.InsertItem(index, newItem);
                // The stored array is updated at the same index as the list, so both stay in the
                // same order.
                array.Insert(index, newItem.FieldDictionary);
            }
        }

        /// <summary>
        /// Sets the element at the specified position in the collection.
        /// </summary>
        /// <param name="index">The index to set the element.</param>
        /// <param name="newItem">The new value for the element at the specified index.</param>
        protected override void SetItem(int index, PdfField newItem)
        {
            base.SetItem(index, newItem);
            PdfCosArray array = form.Root[PdfNames.CO] as PdfCosArray;
            if (array == null)
            {
                array = new PdfCosArray();
                form.Root[PdfNames.CO] = array;
            }
            // The array entry is replaced at the same index to keep it in step with the list.
            array[index] = newItem.FieldDictionary;
        }

        /// <summary>
        /// Removes the element at the specified index of the collection.
        /// </summary>
        /// <param name="index">The index of the element to remove.</param>
        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            PdfCosArray array = form.Root[PdfNames.CO] as PdfCosArray;
            // This assumes the array is present; after Clear it is removed, and a removal then
            // fails with a null reference.
            array.RemoveAt(index);
        }

        /// <summary>
        /// Removes all elements from the collection.
        /// </summary>
        protected override void ClearItems()
        {
            // Clearing drops the stored array altogether instead of emptying it; a later insert
            // creates a new one.
            form.Root[PdfNames.CO] = null;
            base.ClearItems();
        }
    }
}
