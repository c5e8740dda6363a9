namespace Mivoza.Pdf.Forms
{
    using Core;
    using Core.Cos;
    using System.Collections.ObjectModel;
    using System.Linq;

    /// <summary>
    /// Represents collection of items (<see cref="Mivoza.Pdf.Forms.PdfListItem"/>).
    /// </summary>
    /// <seealso cref="Mivoza.Pdf.Forms.PdfComboBoxField"/>
    /// <seealso cref="Mivoza.Pdf.Forms.PdfListBoxField"/>
    public class PdfListItemCollection : Collection<PdfListItem>
    {
        private PdfListField parentField = null;
        /// <summary>
        /// While this flag is true, inserts, replacements and removals leave the field's Opt array
        /// untouched, so the collection can be filled without writing entries back.
        /// </summary>
        private bool syncSuspended = false;

        internal PdfListItemCollection(PdfListField parentField)
        {
            this.parentField = parentField;
        }

        internal bool DisconnectDockingPane
        {
            get
            {
                return this.syncSuspended;
            }

            set
            {
                this.syncSuspended = value;
            }
        }

        /// <summary>
        /// Inserts an element into the <see cref="PdfListItemCollection" /> at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index at which item should be inserted.</param>
        /// <param name="newItem">The <see cref="PdfListItem" /> to insert.</param>
        protected override void InsertItem(int index, PdfListItem newItem)
        {
            if (!this.syncSuspended)
            {
                // Each item is mirrored into Opt as a [value, name] pair at the same index. Opt
                // must already exist and stay index-aligned with this collection.
                PdfCosArray opt = this.parentField.FieldDictionary[PdfNames.Opt] as PdfCosArray;

                PdfCosArray op = new PdfCosArray();
                op.Add(new PdfCosString(newItem.Value));
                op.Add(new PdfCosString(newItem.Name));
                opt.Insert(index, op);
            }

            // Opt is updated before the base call, so if the Opt update throws, the collection is
            // left unchanged.
            base.InsertItem(index, newItem);
        }

        /// <summary>
        /// Replaces the item at the specified index with the specified item.
        /// </summary>
        /// <param name="index">The zero-based index of the item to replace.</param>
        /// <param name="newItem">The new <see cref="PdfListItem"/>.</param>
        protected override void SetItem(int index, PdfListItem newItem)
        {
            if (!this.syncSuspended)
            {
                PdfCosArray opt = this.parentField.FieldDictionary[PdfNames.Opt] as PdfCosArray;

                PdfCosArray op = new PdfCosArray();
                op.Add(new PdfCosString(newItem.Value));
                op.Add(new PdfCosString(newItem.Name));
                // The pair is rebuilt from the new item, so Opt reflects its current value and
                // name.
                opt[index] = op;
            }

            base.SetItem(index, newItem);
        }

        /// <summary>
        /// Removes the item of the specified index from the <see cref="PdfListItemCollection" />.
        /// </summary>
        /// <param name="index">The zero-based index of the item to remove.</param>
        protected override void RemoveItem(int index)
        {
            if (!this.syncSuspended)
            {
                PdfCosArray opt = this.parentField.FieldDictionary[PdfNames.Opt] as PdfCosArray;
                opt.RemoveAt(index);
            }          

            base.RemoveItem(index);
        }

        /// <summary>
        /// Removes all items in the <see cref="PdfListItemCollection" />.
        /// </summary>
        protected override void ClearItems()
        {
            // Clearing always empties Opt, whatever the suspend flag says.
            PdfCosArray opt = this.parentField.FieldDictionary[PdfNames.Opt] as PdfCosArray;
            opt.Clear();

            base.ClearItems();
        }
    }
}
