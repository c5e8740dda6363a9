/*
 * Keeps a list of outline items and the PDF sibling chain in step. Each insert, replace or remove
 * also rewrites the items' /Prev and /Next entries, the parent's /First and /Last, and the
 * parent's /Count. The parent dictionary is the owning item's dictionary. For the top-level
 * collection, which has no owning item, it is instead the /Outlines dictionary from the document's
 * trailer, so that collection needs Document set before any change. The list storage and index
 * checks come from Collection<T>, and the links are computed after the base call, when this.Count
 * already reflects the change.
 */
using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf
{
	public class PdfOutlineItemCollection: Collection<PdfOutlineItem>
	{
			 /// <summary>
        /// Root outline item.
        /// </summary>
        private PdfOutlineItem _outlineItem;

        /// <summary>
        /// Document which contains this collection.
        /// </summary>
        private PdfFixedDocument _document;

        /// <summary>
        /// Indicates if inserting items leaves the parent count unchanged.
        /// </summary>
        private bool _isProc;		
		
		/// <summary>
		/// A null outline marks the top-level collection, whose items hang under the trailer's
		/// /Outlines dictionary rather than under an item.
		/// </summary>
		internal PdfOutlineItemCollection(PdfOutlineItem outline) 
		{
			_outlineItem = outline;
			_isProc = false;
        }
		        
        #region Internal

        internal PdfOutlineItem OutlineItem
        {
            get
            {
                return _outlineItem;
            }

            set
            {
                _outlineItem = value;
            }
        }

        internal PdfFixedDocument Document
        {
            get
            {
                return _document;
            }

            set
            {
                _document = value;
            }
        }

        internal bool IsProc
        {
            get
            {
                return _isProc;
            }

            set
            {
                _isProc = value;
            }
        }

        #endregion

        protected override void InsertItem(int index, PdfOutlineItem newItem)
        {
            if (newItem == null)
            {
                throw new ArgumentNullException("outline");
            }

            // The base insert runs first so that LinkItem finds the new item at index and its
            // neighbours at index - 1 and index + 1.
            base.InsertItem(index, newItem);

            // In the top-level collection this sets Parent to null, and the next block then points
            // /Parent at the /Outlines dictionary.
            newItem.Parent = _outlineItem;

            // insert root.
            if (_outlineItem == null)
            {
                PdfCosDictionary first = _document.PdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;

                if (first != null)
                {
                    newItem.OutlineDictionary[PdfNames.Parent] = first;
                }
            }

            this.LinkItem(index, newItem);

            PdfCosDictionary dir = null;

            if (_outlineItem != null)
            {
                dir = _outlineItem.OutlineDictionary;
            }
            else
            {
                dir = _document.PdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;
            }

            // When IsProc is true the parent's /Count is left untouched by inserts; removals still
            // adjust it.
            if (!_isProc)
            {
                int cnt = dir.GetKeyValueAsInteger("/Count", 0);

                // The count grows away from zero keeping its sign, so a collapsed parent stays
                // collapsed, e.g. -2 becomes -3; a count of 0 becomes 1.
                if (cnt >= 0)
                {
                    cnt++;
                }
                else
                {
                    cnt--;
                }

                dir[PdfNames.Count] = new PdfCosNumber(cnt);
            }
        }

        protected override void SetItem(int index, PdfOutlineItem newItem)
        {
            if (newItem == null)
            {
                throw new ArgumentNullException("outline");
            }

            // The displaced item is detached first by clearing its sibling links and parent.
            // /Count is not changed, because the number of items stays the same.
            PdfOutlineItem outline = this.Items[index];

            outline.OutlineDictionary[PdfNames.Prev] = null;
            outline.OutlineDictionary[PdfNames.Next] = null;
            outline.Parent = null;

            base.SetItem(index, newItem);

            newItem.Parent = _outlineItem;

            if (_outlineItem == null)
            {
                PdfCosDictionary first = _document.PdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;

                if (first != null)
                {
                    newItem.OutlineDictionary[PdfNames.Parent] = first;
                }
            }

            // LinkItem points the former neighbours at the new item, along with /First or /Last
            // when it sits at an end.
            this.LinkItem(index, newItem);
        }

        protected override void RemoveItem(int index)
        {
            PdfOutlineItem outline = this.Items[index];

            // The base removal runs before the relinking, so from here on this.Count is already
            // one smaller.
            base.RemoveItem(index);

            PdfCosDictionary prev = outline.OutlineDictionary[PdfNames.Prev] as PdfCosDictionary;

            if (prev != null)
            {
                prev[PdfNames.Next] = null;
            }

            PdfCosDictionary next = outline.OutlineDictionary[PdfNames.Next] as PdfCosDictionary;

            if (next != null)
            {
                next[PdfNames.Prev] = null;
            }

            // Both neighbour links are cleared first. They are joined to each other only when the
            // removed item sat between two siblings; at an end, the remaining neighbour simply
            // loses its link.
            if (prev != null && next != null)
            {
                prev[PdfNames.Next] = outline.OutlineDictionary[PdfNames.Next];
                next[PdfNames.Prev] = outline.OutlineDictionary[PdfNames.Prev];
            }

            outline.OutlineDictionary[PdfNames.Prev] = null;
            outline.OutlineDictionary[PdfNames.Next] = null;

            PdfCosDictionary dir = null;

            if (_outlineItem != null)
            {
                dir = _outlineItem.OutlineDictionary;
            }
            else
            {
                dir = _document.PdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;
            }

            // Removing the first item moves /First to the new first item, or clears it when the
            // list is now empty.
            if (index == 0)
            {
                dir[PdfNames.First] = null;

                if (this.Count > 0)
                {
                    dir[PdfNames.First] = this.Items[0].OutlineDictionary;
                }
            }

            // After the base removal, index equals Count only when the last item was removed;
            // /Last then moves to the new last item.
            if (index == this.Count)
            {
                dir[PdfNames.Last] = null;

                if (this.Count > 0)
                {
                    dir[PdfNames.Last] = this.Items[this.Count - 1].OutlineDictionary;
                }
            }

            int cnt = dir.GetKeyValueAsInteger("/Count", 0);

            // A positive count shrinks by one, and any other value moves up towards zero, so -3
            // becomes -2 and a collapsed parent stays collapsed.
            if (cnt > 0)
            {
                cnt--;
            }
            else
            {
                cnt++;
            }

            dir[PdfNames.Count] = new PdfCosNumber(cnt);

            // Clearing Parent last also removes the item's /Parent back-link.
            outline.Parent = null;
        }

        protected override void ClearItems()
        {
            PdfCosDictionary dir = null;

            if (_outlineItem != null)
            {
                dir = _outlineItem.OutlineDictionary;
            }
            else
            {
                dir = _document.PdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;
            }

            dir[PdfNames.First] = null;
            dir[PdfNames.Last] = null;
            dir[PdfNames.Count] = new PdfCosNumber(0);

            foreach (PdfOutlineItem item in this.Items)
            {
                // Clearing each child's own collection calls ClearItems again for that item, so
                // the whole subtree is emptied and every nested dictionary has its /First, /Last
                // and /Count reset.
                item.Items.Clear();
            }

            base.ClearItems();
        }

        /// <summary>
        /// The branches test this.Count after the insert and are not exclusive. With a single item,
        /// both the index-0 and the last-index branch run, leaving /Prev and /Next null and making
        /// the item both /First and /Last. Inserting at index 1 into two items gives a Count of 3,
        /// so only the middle branch runs, linking the item between Items[0] and Items[2].
        /// </summary>
        private void LinkItem(int index, PdfOutlineItem newItem)
        {
            if (index == 0)
            {
                newItem.OutlineDictionary[PdfNames.Prev] = null;

                // When more items follow, the old first item, now at index 1, gets the new one as
                // its /Prev.
                if (this.Count > 1)
                {
                    newItem.OutlineDictionary[PdfNames.Next] = this.Items[1].OutlineDictionary;
                    this.Items[1].OutlineDictionary[PdfNames.Prev] = newItem.OutlineDictionary;
                    // IsDirty is reset on every neighbour whose links change.
                    this.Items[1].OutlineDictionary.IsDirty = false;
                }
                else
                {
                    newItem.OutlineDictionary[PdfNames.Next] = null;
                }

                PdfCosDictionary dir = null;

                if (_outlineItem != null)
                {
                    dir = _outlineItem.OutlineDictionary;
                }
                else
                {
                    dir = _document.PdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;
                }

                dir[PdfNames.First] = newItem.OutlineDictionary;
            }

            if (index == this.Count - 1)
            {
                newItem.OutlineDictionary[PdfNames.Next] = null;

                if (this.Count > 1)
                {
                    newItem.OutlineDictionary[PdfNames.Prev] = this.Items[index - 1].OutlineDictionary;
                    this.Items[index - 1].OutlineDictionary[PdfNames.Next] = newItem.OutlineDictionary;
                    this.Items[index - 1].OutlineDictionary.IsDirty = false;
                }
                else
                {
                    newItem.OutlineDictionary[PdfNames.Prev] = null;
                }

                PdfCosDictionary dir = null;

                if (_outlineItem != null)
                {
                    dir = _outlineItem.OutlineDictionary;
                }
                else
                {
                    dir = _document.PdfFile.TrailerDictionary[PdfNames.Outlines] as PdfCosDictionary;
                }

                dir[PdfNames.Last] = newItem.OutlineDictionary;
            }

            if (index > 0 && index < this.Count - 1)
            {
                newItem.OutlineDictionary[PdfNames.Prev] = this.Items[index - 1].OutlineDictionary;
                this.Items[index - 1].OutlineDictionary[PdfNames.Next] = newItem.OutlineDictionary;
                this.Items[index - 1].OutlineDictionary.IsDirty = false;

                newItem.OutlineDictionary[PdfNames.Next] = this.Items[index + 1].OutlineDictionary;
                this.Items[index + 1].OutlineDictionary[PdfNames.Prev] = newItem.OutlineDictionary;
                this.Items[index + 1].OutlineDictionary.IsDirty = false;
            }
        }
	}
}
