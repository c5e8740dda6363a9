/*
 * Keeps a folder's child list in step with the PDF linked list that stores it. In that list, the
 * parent dictionary's Child entry points at the first child and each child's Next entry points at
 * its following sibling. The constructor loads that chain, and through it the whole subtree,
 * because each wrapped folder builds its own collection. A thread-static set shared by those
 * nested constructors stops the walk at any dictionary already seen, so a cyclic or shared chain
 * cannot loop forever. After loading, each insert, replace and remove relinks Child and Next and
 * updates the affected folders' Parent.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents an collection of PDF portfolio folders.
    /// </summary>
    public class PdfPortfolioFolderCollection : Collection<PdfPortfolioFolder>
    {
        #region Constructors

        internal PdfPortfolioFolderCollection(PdfPortfolioFolder parent)
        {
            m_parent = parent;

            int index = 0;

            // Only the top-level constructor call creates the set. Nested constructions, triggered
            // by new PdfPortfolioFolder below, find it already present and share it.
            bool outermost = s_loadingDictionaries == null;

            if (outermost)
            {
                s_loadingDictionaries = new HashSet<PdfCosDictionary>();
                // The parent's own dictionary is recorded first, so a Child or Next entry pointing
                // back to it ends the walk.
                s_loadingDictionaries.Add(m_parent.Dictionary);
            }

            try
            {
                PdfCosDictionary firstChildDictionary = m_parent.Dictionary[PdfNames.Child] as PdfCosDictionary;

                // HashSet.Add returns false for a dictionary already visited anywhere in the
                // current load, ending this chain there.
                while (firstChildDictionary != null && s_loadingDictionaries.Add(firstChildDictionary))
                {
                    PdfPortfolioFolder portfolioFolder = new PdfPortfolioFolder(firstChildDictionary);
                    // Calls the base class directly so that loading does not run InsertItem, which
                    // would rewrite the Next entries it is reading.
                    base.InsertItem(index, portfolioFolder);
                    // Set after the item is in the list; the Parent setter writes the parent's
                    // dictionary into the child's Parent entry.
                    portfolioFolder.Parent = m_parent;
                    index = index + 1;
                    firstChildDictionary = firstChildDictionary[PdfNames.Next] as PdfCosDictionary;
                }
            }
            finally
            {
                // Cleared only by the outermost call, and inside finally, so an exception during
                // loading does not leave the set behind for the next load on this thread.
                if (outermost)
                {
                    s_loadingDictionaries = null;
                }
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets the parent folder.
        /// </summary>
        public PdfPortfolioFolder Parent
        {
            get
            {
                return m_parent;
            }
        }

        internal PdfPortfolio PortfolioReference
        {
            get
            {
                return m_PortfolioReference;
            }
            set
            {
                m_PortfolioReference = value;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Inserts element into the Collection at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index at which newItem should be inserted.</param>
        /// <param name="newItem">The object to insert.</param>
        protected override void InsertItem(int index, PdfPortfolioFolder newItem)
        {
            if (newItem == null)
            {
                throw new ArgumentNullException("folder");
            }

            // The item is added to the list before BuildNext, which relies on Count and Items
            // already including it.
            base.InsertItem(index, newItem);
            newItem.Parent = m_parent;

            BuildNext(index, newItem);
        }

        /// <summary>
        /// Replaces the element at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the element to replace.</param>
        /// <param name="newItem">The new value for the element at the specified index.</param>
        protected override void SetItem(int index, PdfPortfolioFolder newItem)
        {
            if (newItem == null)
            {
                throw new ArgumentNullException("folder");
            }

            // The old item is detached first: its predecessor's Next and its own Next are cleared,
            // so BuildNext can relink the new item at the same position.
            PdfPortfolioFolder item = this.Items[index];

            PdfCosDictionary previousDictionary = FindPreviousDictionary(item.Dictionary);

            if (previousDictionary != null)
            {
                previousDictionary[PdfNames.Next] = null;
            }

            item.Dictionary[PdfNames.Next] = null;
            // Clearing Parent also nulls the old item's Parent entry.
            item.Parent = null;

            base.SetItem(index, newItem);
            newItem.Parent = m_parent;

            BuildNext(index, newItem);
        }

        /// <summary>
        /// Removes the element at the specified index of the Collection.
        /// </summary>
        /// <param name="index">The zero-based index of the element to remove.</param>
        protected override void RemoveItem(int index)
        {
            PdfPortfolioFolder item = this.Items[index];

            base.RemoveItem(index);

            // Still finds the predecessor after the base removal, because it walks the Child/Next
            // chain, which has not been changed yet.
            PdfCosDictionary previousDictionary = FindPreviousDictionary(item.Dictionary);

            if (previousDictionary != null)
            {
                previousDictionary[PdfNames.Next] = null;
            }

            // Next is read from the removed item's dictionary before it is cleared, so the
            // predecessor can skip over it. Example: with A→B→C, removing B sets A's Next to C.
            PdfCosDictionary nextDictionary = item.Dictionary[PdfNames.Next] as PdfCosDictionary;

            if (previousDictionary != null && nextDictionary != null)
            {
                previousDictionary[PdfNames.Next] = nextDictionary;
            }

            item.Dictionary[PdfNames.Next] = null;

            // Removing index 0 moves Child to the new first item, or leaves it null when the list
            // is now empty.
            if (index == 0)
            {
                m_parent.Dictionary[PdfNames.Child] = null;

                if (this.Count > 0)
                {
                    m_parent.Dictionary[PdfNames.Child] = this.Items[0].Dictionary;
                }
            }

            item.Parent = null;
        }

        /// <summary>
        /// Removes all elements from the Collection.
        /// </summary>
        protected override void ClearItems()
        {
            // Each child's own collection is cleared first, which recursively drops the Child
            // links of the whole subtree before the items themselves are removed.
            m_parent.Dictionary[PdfNames.Child] = null;

            foreach (PdfPortfolioFolder folder in this.Items)
            {
                folder.Folders.Clear();
            }

            base.ClearItems();
        }

        /// <summary>
        /// Links newItem into the chain once it sits at index. Example with Count 3 after
        /// insertion: index 0 sets newItem's Next to Items[1] and Child to newItem; index 2 sets
        /// newItem's Next to null and Items[1]'s Next to newItem; index 1 sets Items[0]'s Next to
        /// newItem and newItem's Next to Items[2].
        /// </summary>
        private void BuildNext(int index, PdfPortfolioFolder newItem)
        {
            // A sole item (Count 1) takes this branch and only becomes Child.
            if (index == 0) // first
            {
                if (this.Count > 1)
                {
                    newItem.Dictionary[PdfNames.Next] = this.Items[1].Dictionary;
                }

                m_parent.Dictionary[PdfNames.Child] = newItem.Dictionary;
            }
            else if (index == this.Count - 1) //last
            {
                newItem.Dictionary[PdfNames.Next] = null;

                if (this.Count > 1)
                {
                    this.Items[index - 1].Dictionary[PdfNames.Next] = newItem.Dictionary;
                }
            }
            else
            {
                this.Items[index - 1].Dictionary[PdfNames.Next] = newItem.Dictionary;
                newItem.Dictionary[PdfNames.Next] = this.Items[index + 1].Dictionary;
            }
        }

        /// <summary>
        /// Walks from Child along Next until it reaches dictionary, and returns the entry just
        /// before it. Null means dictionary is the first child or is not in the chain.
        /// </summary>
        private PdfCosDictionary FindPreviousDictionary(PdfCosDictionary dictionary)
        {
            PdfCosDictionary previousDictionary = null;

            PdfCosDictionary currentDictionary = m_parent.Dictionary[PdfNames.Child] as PdfCosDictionary;

            while (currentDictionary != null && currentDictionary != dictionary)
            {
                previousDictionary = currentDictionary;
                currentDictionary = currentDictionary[PdfNames.Next] as PdfCosDictionary;
            }

            return previousDictionary;
        }

        #endregion

        #region Fields

        private PdfPortfolioFolder m_parent;
        private PdfPortfolio m_PortfolioReference;

        /// <summary>
        /// ThreadStatic gives each thread its own set, so loads on different threads do not share
        /// visited dictionaries.
        /// </summary>
        [ThreadStatic]
        private static HashSet<PdfCosDictionary> s_loadingDictionaries;

        #endregion
    }
}
