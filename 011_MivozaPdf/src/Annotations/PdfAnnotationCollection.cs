/*
 * Keeps a page's annotation list and the page dictionary's /Annots array in step: each insert,
 * replace, remove, clear or move applied to the Collection is repeated on the array at the same
 * index, so list position i and array position i refer to the same annotation. The overrides also
 * set each annotation's Page and write the page dictionary into the annotation's /P entry. The
 * /Annots array is created when the first item is inserted or replaced. MoveAnnotation calls the
 * base Collection methods directly so the overrides do not run a second time.
 */
using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Page annotations.
    /// </summary>
    public class PdfAnnotationCollection : Collection<PdfAnnotation>
    {
        /// <summary>
        /// Owning page; its ContentStreamContainer is the dictionary that holds the /Annots entry.
        /// </summary>
        private PdfPage page;
        internal PdfAnnotationCollection(PdfPage page)
        {
            this.page = page;
        }

        protected override void InsertItem(int index, PdfAnnotation newItem)
        {
            // An annotation already in the list is ignored, so adding a duplicate leaves both the
            // list and /Annots unchanged.
            if (IndexOf(newItem) == -1)
            {
                PdfCosArray annotsArray = page.ContentStreamContainer[PdfNames.Annots] as PdfCosArray;
                if (annotsArray == null)
                {
                    annotsArray = new PdfCosArray();
                    page.ContentStreamContainer[PdfNames.Annots] = annotsArray;
                }
                base.InsertItem(index, newItem);
                newItem.Page = page;

                // The dictionary is inserted only if /Annots does not already hold it, so the same
                // dictionary is not listed twice.
                if (annotsArray.IndexOf(newItem.CosDict) == -1)
                {
                    annotsArray.Insert(index, newItem.CosDict);
                    newItem.CosDict[PdfNames.P] = page.ContentStreamContainer;
                }
            }
        }

        protected override void SetItem(int index, PdfAnnotation newItem)
        {
            // The replaced annotation is detached from the page before the new one takes its slot,
            // and its array slot is then overwritten at the same index.
            PdfAnnotation old = this.Items[index];
            old.Page = null;
            base.SetItem(index, newItem);
            newItem.Page = page;

            PdfCosArray annotsArray = page.ContentStreamContainer[PdfNames.Annots] as PdfCosArray;
            if (annotsArray == null)
            {
                annotsArray = new PdfCosArray();
                page.ContentStreamContainer[PdfNames.Annots] = annotsArray;
            }

            annotsArray[index] = newItem.CosDict;
            newItem.CosDict[PdfNames.P] = page.ContentStreamContainer;
        }

        protected override void RemoveItem(int index)
        {
            PdfAnnotation old = this.Items[index];
            old.Page = null;
            base.RemoveItem(index);

            PdfCosArray annotsArray = page.ContentStreamContainer[PdfNames.Annots] as PdfCosArray;
            annotsArray.RemoveAt(index);
        }

        protected override void ClearItems()
        {
            // Clears each annotation's /P back-reference, then drops the whole /Annots entry
            // rather than emptying the array.
            for (int i = this.Count - 1; i >= 0; i--)
            {
                this[i].CosDict[PdfNames.P] = null;
            }

            page.ContentStreamContainer[PdfNames.Annots] = null;
            base.ClearItems();
        }

        /// <summary>
        /// Move annotation
        /// </summary>
        /// <returns>True if annotation is moved, false otherwise.</returns>
        public bool MoveAnnotation(PdfAnnotation annotation, int step)
        {
            int i = IndexOf(annotation);
            // Rejects unknown annotations, a zero step and targets outside 0..Count-1; e.g. with
            // Count 3 and i 1, step 1 moves to index 2 but step 2 gives 3 and returns false.
            if (i == -1 || step == 0 || (i + step < 0 && step < 0) || (i + step >= Count && step > 0))
            {
                return false;
            }
            // Removing first and then inserting at i+step on the shortened list gives the intended
            // order: [A,B,C] moving A by 1 becomes [B,A,C]. The same two steps are repeated on
            // /Annots below.
            base.RemoveItem(i);
            base.InsertItem(i + step, annotation);

            // move annotations in cos dictionary
            PdfCosArray annotsArray = page.ContentStreamContainer[PdfNames.Annots] as PdfCosArray;
            PdfCosObject item = annotsArray[i];
            annotsArray.RemoveAt(i);
            annotsArray.Insert(i + step, item);
            return true;
        }
    }
}
