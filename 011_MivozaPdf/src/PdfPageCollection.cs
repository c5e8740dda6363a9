/*
 * Keeps a list of PdfPage objects in step with the PDF page tree, whose root is the /Pages
 * dictionary of the document's trailer. The constructor loads the existing pages without touching
 * the tree. After that, the Collection<T> overrides turn each insert, replace, remove and clear
 * into matching edits of /Kids arrays and /Count values. Inserts also merge the page's form fields
 * and optional content groups into the document. Removals also clear outline destinations that
 * point at the page.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Destinations;
using Mivoza.Pdf.Forms;
using Mivoza.Pdf.Graphics.OptionalContent;






namespace Mivoza.Pdf
{
    /// <summary>
    /// Represents a collection of <see cref="PdfPage"/> instances for a PDF document.
    /// </summary>
    public class PdfPageCollection : Collection<PdfPage>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPageCollection"/> class.
        /// </summary>
        /// <param name="document">The document.</param>
        internal PdfPageCollection(PdfFixedDocument document, bool create, bool emulate, bool isInterlaceEnable)
        {
            Document = document;

            m_rootNode = document.PdfFile.TrailerDictionary[PdfNames.Pages] as PdfCosDictionaryContainer;

            // This /Count value is replaced below whenever the trailer dictionary is present, so
            // it only matters as the fallback.
            int count = m_rootNode.GetKeyValueAsInteger("/Count", 0);
            PdfCosArray kids = m_rootNode[PdfNames.Kids] as PdfCosArray;

            // A root with no /Kids gets an empty array and a zero count, so later code can read
            // kids without a null check.
            if (kids == null)
            {
                kids = new PdfCosArray();
                m_rootNode[PdfNames.Kids] = kids;
                m_rootNode[PdfNames.Count] = new PdfCosNumber(0);
            }

          if(document.PdfFile.TrailerDictionary!=null)
            {
              count = document.PdfFile.TrailerDictionary.PageDictionaries.Count;
            }

            // Calls base.InsertItem rather than Insert. This bypasses the override, so pages that
            // are already in the tree are not inserted into /Kids again and no /Count is raised a
            // second time.
            for (int i = 0; i < count; i++)
            {
              PdfPage page = new PdfPage(document.PdfFile.TrailerDictionary.PageDictionaries[i] as PdfCosDictionaryContainer, create, emulate, isInterlaceEnable);
              page.Document = Document;
              // A page that has only been loaded is marked as not changed.
              page.ContentStreamContainer.IsDirty = false;
              
              base.InsertItem(i, page);
            }
        }

        /// <summary>
        /// Inserts an item into the collection at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index at which item should be inserted.</param>
        /// <param name="item">The object to insert. The value can be null for reference types.</param>
        protected override void InsertItem(int index, PdfPage newItem)
        {

            PdfCosArray kids = m_rootNode[PdfNames.Kids] as PdfCosArray;
            // The insert goes ahead only when the page's container is not already a direct child
            // of the root. Otherwise the call does nothing, and the page is not added to this list
            // either.
            if (kids.IndexOf(newItem.ContentStreamContainer) ==-1)
            {
                // The page is placed in the list first, because BuildNode finds its neighbours
                // through this[index - 1] and this[index + 1].
                base.InsertItem(index, newItem);

                // With an empty root, the page becomes the only child and /Count becomes 1.
                if (kids.Length == 0)
                {
                    kids.Insert(index, newItem.ContentStreamContainer);
                    newItem.ContentStreamContainer[PdfNames.Parent] = m_rootNode;
                    m_rootNode[PdfNames.Count] = new PdfCosNumber((double)kids.Length);
                }
                else
                {
                    BuildNode(index, newItem.CosDictionary);
                }

                newItem.Document = Document;

                for (int i = 0; i < newItem.Fields.Count; i++)
                {
                    // The form is searched by name before QuoteOptions runs, so formField shows
                    // the form as it was before this page field was passed to it.
                    PdfField formField = Document.Form.Fields[newItem.Fields[i].Name];

                    Document.Form.Fields.QuoteOptions(newItem.Fields[i]);
                    if (formField != null)
                    {
                        // When the form already holds a field with the same name, ExitDrive and
                        // ListAspect are called on the page's field list at position i, with that
                        // existing field.
                        newItem.Fields.ExitDrive(newItem.Fields[i]);
                        newItem.Fields.ListAspect(i, formField);
                    }
                }

                if (newItem.OptionalContentGroups.Count > 0)
                {
                    if (Document.OptionalContentProperties == null)
                    {
                        Document.OptionalContentProperties = new PdfOptionalContentProperties();
                    }

                    for (int i = 0; i < newItem.OptionalContentGroups.Count; i++)
                    {
                        // Groups are matched through their COS dictionary. A group the document
                        // does not know yet is added to the document's list. A known one is
                        // swapped in, so the page and the document share one instance.
                        PdfOptionalContentGroup ocg = Document.OptionalContentProperties.OcgList.GetOptionalContentGroupForCosObject(newItem.OptionalContentGroups[i].CosDictionary);

                        if (ocg == null)
                        {
                            Document.OptionalContentProperties.OcgList.Add(newItem.OptionalContentGroups[i]);
                        }
                        else
                        {
                            // The page's group list only accepts assignment while AllowChanges is
                            // true, so it is opened for this one write and closed again.
                            newItem.OptionalContentGroups.AllowChanges = true;
                            newItem.OptionalContentGroups[i] = ocg;
                            newItem.OptionalContentGroups.AllowChanges = false;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Replaces the item at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the item to replace.</param>
        /// <param name="item">The new value for the item at the specified index. The value can be null for reference types.</param>
        protected override void SetItem(int index, PdfPage newItem)
        {
            base.SetItem(index, newItem);

            PdfCosArray kids = m_rootNode[PdfNames.Kids] as PdfCosArray;

            kids[index] = newItem.ContentStreamContainer;
            newItem.ContentStreamContainer[PdfNames.Parent] = m_rootNode;
            m_rootNode[PdfNames.Count] = new PdfCosNumber((double)kids.Length);

            newItem.Document = Document;
        }

        /// <summary>
        /// Removes the item at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the item to remove.</param>
        protected override void RemoveItem(int index)
        {
            // The page is read through this[index] before base.RemoveItem, while it is still at
            // that position.
            this[index].Fields.Clear();
            this[index].Document = null;

            PdfPage page = this[index];
            base.RemoveItem(index);

            RemovePageFromTree(page);
            ClearOutlineDestinations(Document.Outline, page);
        }

        /// <summary>
        /// Removes all items from the collection.
        /// </summary>
        protected override void ClearItems()
        {
            // Only the root's /Kids is emptied. Nested intermediate nodes are not visited.
            base.ClearItems();

            PdfCosArray kids = m_rootNode[PdfNames.Kids] as PdfCosArray;

            kids.Clear();
            m_rootNode[PdfNames.Count] = new PdfCosNumber(0);
        }

        /// <summary>
        /// Finds the list position of a page by comparing its container reference, one page at a
        /// time. Returns -1 when no page matches.
        /// </summary>
        internal int GetPageIndex(PdfCosDictionary dictionary)
        {
            for (int index = 0; index < Count; index++)
            {
                if (this[index].ContentStreamContainer == dictionary)
                {
                    return index;
                }
            }

            return -1;
        }

        /// <summary>
        /// Creates new PDF page and adds it to the collection.
        /// </summary>
        /// <returns>PdfPage object.</returns>
        public PdfPage Add()
        {
            PdfPage page = new PdfPage();
            // base.Add goes through the InsertItem override at the end of the list, so the new
            // page is linked into the tree.
            base.Add(page);
            return page;
        }


        /// <summary>
        /// Puts the page dictionary next to a neighbour page, in the neighbour's parent node.
        /// Normally the neighbour is the previous page, and the new page goes at neighbour position
        /// + 1. At index 0 the neighbour is the page that used to be first, at this[1]. If that
        /// page sits at position 0 of its parent, the offset becomes 0 and the new page goes in
        /// front of it. Example: index 3, the neighbour is at position 4 in its parent, so the new
        /// page goes in at 5.
        /// </summary>
        private void BuildNode(int index, PdfCosDictionary pageDictionary)
        {
            PdfPage refPage = null;
            int refPageLocation = 1;
            if(index>0)
            {
            refPage = this[index - 1];
            refPageLocation = 1;
            }
            else
            {
            refPage = this[index + 1];
            refPageLocation = -1;

            }
            PdfCosDictionary refPageParent = refPage.CosDictionary[PdfNames.Parent] as PdfCosDictionary;

            if (refPageParent != null)
            {
                PdfCosArray kids = refPageParent[PdfNames.Kids] as PdfCosArray;

                if (kids != null)
                {
                    int pos = kids.IndexOf(refPage.CosDictionary);
                    if (pos == 0 && refPageLocation== -1)
                    {
                        refPageLocation = 0;
                    }
                    kids.Insert(pos + refPageLocation, pageDictionary);
                    pageDictionary[PdfNames.Parent] = refPageParent;
                }
            }

            // Every ancestor of the parent, up to the root, gets /Count raised by one. If the
            // neighbour had no parent, nothing is inserted and no count changes.
            while (refPageParent != null)
            {
                PdfCosNumber pageCount = refPageParent[PdfNames.Count] as PdfCosNumber;

                if (pageCount != null)
                {
                    refPageParent[PdfNames.Count] = new PdfCosNumber(pageCount.Value + 1);
                }

                refPageParent = refPageParent[PdfNames.Parent] as PdfCosDictionary;
            }
        }

  

        /// <summary>
        /// Walks from the page up to the root, lowering /Count by one at each level. The page is
        /// unlinked from its direct parent's /Kids. A node whose count drops to 0 is then unlinked
        /// from its own parent on the next pass. Example: page → node N (count 1) → root (count 5).
        /// N drops to 0 and loses the page, then the root drops to 4 and loses N.
        /// </summary>
        private void RemovePageFromTree(PdfPage page)
        {
            PdfCosDictionary prevParent = null;
            PdfCosDictionary parent = page.CosDictionary;
            PdfCosDictionary rm = parent[PdfNames.Parent] as PdfCosDictionary;

            while (rm != null)
            {
                prevParent = null;
                PdfCosNumber count = rm[PdfNames.Count] as PdfCosNumber;

                if (count != null)
                {
                    double value = count.Value - 1;
                    rm[PdfNames.Count] = new PdfCosNumber(value);
                    prevParent = (value == 0) ? rm : null;
                }

                PdfCosArray kids = rm[PdfNames.Kids] as PdfCosArray;

                if (kids != null && parent != null)
                {
                    kids.Remove(parent);
                    parent[PdfNames.Parent] = null;
                }

                parent = prevParent;
                rm = rm[PdfNames.Parent] as PdfCosDictionary;
            }
        }

        /// <summary>
        /// Checks only the items in the given collection and does not go into nested items. The
        /// destination of a GoTo action is used before the item's own destination.
        /// </summary>
        private void ClearOutlineDestinations(PdfOutlineItemCollection outlines, PdfPage page)
        {
            for (int i = 0; i < outlines.Count; i++)
            {
                PdfPageDirectDestination pageDestination = null;

                PdfGoToAction goToAction = outlines[i].Action as PdfGoToAction;
                if (goToAction != null)
                {
                    pageDestination = goToAction.Destination as PdfPageDirectDestination;
                }
                else
                {
                    pageDestination = outlines[i].Destination as PdfPageDirectDestination;
                }

                if (pageDestination != null && pageDestination.Page == page)
                {
                    pageDestination.Page = null;
                }
            }
        }

        private PdfFixedDocument Document;

        private PdfCosDictionaryContainer m_rootNode;
    }
}
