/*
 * Builds an ordered list of portfolio items from a document's embedded-files name tree and keeps
 * it in step with a flat array of alternating key and item dictionaries. The constructor flattens
 * every Names and Kids node of the tree into that array and then builds one item per pair. The
 * overridden insert, set, remove and clear methods edit the item list and the array at matching
 * positions: item n sits at array slots 2n and 2n+1. DisconnectEditor re-encodes keys and then
 * sorts them ordinally. Its swaps also go through SetItem, so the array's order follows the item
 * order.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Portfolios
{
    /// <summary>
    /// Represents a collection of portfolio item in sorted order.
    /// </summary>
    public class PdfPortfolioItemCollection : Collection<PdfPortfolioItem>
    {
        /// <summary>
        /// Flat array of alternating key strings and item dictionaries. It is never null after
        /// construction, and its length stays twice the item count.
        /// </summary>
        private PdfCosArray m_names;

        /// <summary>
        /// An empty array is used when the document has no Names dictionary or no EmbeddedFiles
        /// entry, so the collection then starts empty.
        /// </summary>
        internal PdfPortfolioItemCollection(PdfCosDictionary document)
        {
            PdfCosDictionary names = document[PdfNames.Names] as PdfCosDictionary;

            if (names != null)
            {
                PdfCosDictionary embeddedFilesNode = names[PdfNames.EmbeddedFiles] as PdfCosDictionary;

                if (embeddedFilesNode != null)
                {
                    m_names = FlattenNameTree(embeddedFilesNode);
                }
            }

            if (m_names == null)
            {
                m_names = new PdfCosArray();
            }

            // Step two: each pair becomes one item, e.g. slots 4 and 5 become item 2.
            for (int i = 0; i < m_names.Length; i += 2)
            {
                PdfCosDictionary itemDictionary = m_names[i + 1] as PdfCosDictionary;
                PdfPortfolioItem portfolioItem = new PdfPortfolioItem(itemDictionary);
                portfolioItem.ValueString = m_names[i] as PdfCosString;

                // Calls the base insert directly. This skips the override, so the pair already in
                // m_names is not inserted a second time.
                base.InsertItem(i / 2, portfolioItem);
            }
        }

        /// <summary>
        /// Returns the live array, not a copy, so later edits to the collection show up in it.
        /// </summary>
        internal PdfCosArray DisableActivator
        {
            get { return m_names; }
        }

        /// <summary>
        /// Produces a new array, so the document's own Names arrays are only read and never
        /// changed.
        /// </summary>
        private PdfCosArray FlattenNameTree(PdfCosDictionary document)
        {
            PdfCosArray namesArray = new PdfCosArray();

            CollectNames(namesArray, document);

            return namesArray;
        }

        private void CollectNames(PdfCosArray namesArray, PdfCosDictionary node)
        {
            CollectNames(namesArray, node, new List<PdfCosDictionary>());
        }

        /// <summary>
        /// Walks the tree depth-first: a node's own Names pairs come first, then its Kids in order.
        /// The visited list makes a node that appears again, as in a cycle, get skipped.
        /// </summary>
        private void CollectNames(PdfCosArray namesArray, PdfCosDictionary node, List<PdfCosDictionary> visitedNodes)
        {
            if (node == null || visitedNodes.Contains(node))
            {
                return;
            }

            visitedNodes.Add(node);

            PdfCosArray nodeNamesArray = node[PdfNames.Names] as PdfCosArray;

            if (nodeNamesArray != null)
            {
                // Stepping in pairs with i + 1 < Length drops a trailing key that has no value.
                for (int i = 0; i + 1 < nodeNamesArray.Length; i += 2)
                {
                    PdfCosString name = nodeNamesArray[i] as PdfCosString;
                    PdfCosDictionary item = nodeNamesArray[i + 1] as PdfCosDictionary;

                    // Only the value is checked. A pair whose value is not a dictionary is left
                    // out whole, so the output keeps its key/value alternation.
                    if (item != null)
                    {
                        namesArray.Add(name);
                        namesArray.Add(item);
                    }
                }
            }

            PdfCosArray kidsArray = node[PdfNames.Kids] as PdfCosArray;

            if (kidsArray != null)
            {
                for (int i = 0; i < kidsArray.Length; i++)
                {
                    PdfCosDictionary childNode = kidsArray[i] as PdfCosDictionary;

                    if (childNode != null)
                    {
                        CollectNames(namesArray, childNode, visitedNodes);
                    }
                }
            }
        }

        /// <summary>
        /// Inserts an element into the portfolio item collection at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index at which item should be inserted.</param>
        /// <param name="newItem">The portfolio item to insert.</param>
        protected override void InsertItem(int index, PdfPortfolioItem newItem)
        {
            // An item already in the collection is ignored, so neither list changes.
            if (base.IndexOf(newItem) == -1)
            {
                base.InsertItem(index, newItem);

                if (string.IsNullOrEmpty(newItem.ValueString.Value))
                {
                    // An empty key is replaced with the current tick count followed by the item
                    // count after insertion; with three items the key ends in "3".
                    newItem.ValueString.Value = DateTime.Now.Ticks.ToString() + base.Count.ToString();
                }

                // Item index 1 maps to array slots 2 and 3. The key goes in first so the
                // dictionary lands right after it.
                m_names.Insert(index * 2, newItem.ValueString);
                m_names.Insert((index * 2) + 1, newItem.EmbeddedFileParameters.DisconnectDockingPane);
            }
        }

        /// <summary>
        /// Replaces the item at the specified index with the specified item.
        /// </summary>
        /// <param name="index">The zero-based index of the item to replace.</param>
        /// <param name="newItem">The new item.</param>
        protected override void SetItem(int index, PdfPortfolioItem newItem)
        {
            base.SetItem(index, newItem);

            m_names[index * 2] = newItem.ValueString;
            m_names[(index * 2) + 1] = newItem.EmbeddedFileParameters.DisconnectDockingPane;
        }

        /// <summary>
        /// Removes the item at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the portfolio item to remove.</param>
        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);

            // The value slot is removed first, so index * 2 still points at the key; for index 1,
            // slot 3 goes, then slot 2.
            m_names.RemoveAt(index * 2 + 1);
            m_names.RemoveAt(index * 2);
        }

        /// <summary>
        /// Removes all items from the collection.
        /// </summary>
        protected override void ClearItems()
        {
            m_names.Clear();
            base.ClearItems();
        }

        internal void DisconnectEditor()
        {
            // Round-trips each key through PdfDocEncoding, so it holds only what that encoding can
            // map back.
            PdfDocEncoding stringSanitizer = PdfDocEncoding.Instance;

            int count = base.Count;

            for (int i = 0; i < count; i++)
            {
                this[i].ValueString.Value = stringSanitizer.GetString(stringSanitizer.GetBytes(this[i].ValueString.Value));
            }

            bool sorted = false;

            // A bubble sort by ordinal comparison that repeats passes until one makes no swap. For
            // keys "b","a", one swap gives "a","b" and the next pass ends the loop.
            while (!sorted)
            {
                sorted = true;

                for (int i = 0; i < count - 1; i++)
                {
                    if (string.CompareOrdinal(this[i].ValueString.Value, this[i + 1].ValueString.Value) > 0)
                    {
                        PdfPortfolioItem item = this[i];
                        // Assigning through the indexer calls SetItem, which rewrites the matching
                        // pair in m_names.
                        this[i] = this[i + 1];
                        this[i + 1] = item;
                        sorted = false;
                    }
                }
            }
        }

        /// <summary>
        /// Gets portfolio item by item key.
        /// </summary>
        /// <param name="name">The item key.</param>
        public PdfPortfolioItem this[string name]
        {
            // A linear scan that returns the first item whose key matches exactly and
            // case-sensitively, or null if none does.
            get
            {
                PdfPortfolioItem result = null;
                int count = base.Count;

                for (int i = 0; i < count; i++)
                {
                    if (this[i].ValueString.Value == name)
                    {
                        result = this[i];
                        break;
                    }
                }

                return result;
            }
        }

    }
}
