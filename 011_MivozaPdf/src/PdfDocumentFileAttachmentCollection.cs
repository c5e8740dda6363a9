/*
 * Mirrors a document's embedded-file name tree as a list of attachments, and keeps one flat array
 * of name/file-specification pairs and, when the catalog has one, its /AF array in step with list
 * changes. The constructor flattens the tree through the recursive CollectNames walk and wraps
 * each pair. After that, each insert, replace, remove or clear on the list is copied into the pair
 * array, where item i sits at slots 2i and 2i+1. SortByName reorders the list by ordinal name, and
 * its swaps reach the array through the same overrides.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf
{
    public class PdfDocumentFileAttachmentCollection : System.Collections.ObjectModel.Collection<PdfDocumentFileAttachment>
    {
        /// <summary>
        /// The catalog's /AF array, or null when the catalog has none; while it is null, all
        /// associated-file upkeep below is skipped.
        /// </summary>
        private Mivoza.Pdf.Core.Cos.PdfCosArray associatedFiles;
        /// <summary>
        /// Flat pair array with the name string at slot 2i and the file-specification dictionary at
        /// 2i+1 for list item i; it is never null once the constructor ends.
        /// </summary>
        private Mivoza.Pdf.Core.Cos.PdfCosArray namesArray;

        /// <summary>
        /// A catalog without /Names or without /EmbeddedFiles leaves an empty pair array, so a
        /// document with no attachments gives an empty list.
        /// </summary>
        internal PdfDocumentFileAttachmentCollection(Mivoza.Pdf.Core.Cos.PdfCosDictionary catalog)
        {
            Mivoza.Pdf.Core.Cos.PdfCosDictionary name = catalog[Mivoza.Pdf.Core.PdfNames.Names] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
            if (name != null)
            {
                Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = name[Mivoza.Pdf.Core.PdfNames.EmbeddedFiles] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                if (pdfCosDictionary != null)
                {
                    namesArray = FlattenNameTree(pdfCosDictionary);
                }
            }
            if (namesArray == null)
            {
                namesArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
            }
            this.associatedFiles = (catalog["/AF"] as Mivoza.Pdf.Core.Cos.PdfCosArray);
            for (int i = 0; i < namesArray.Length; i += 2)
            {
                Mivoza.Pdf.Core.Cos.PdfCosDictionary fileSpec = namesArray[i + 1] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                PdfDocumentFileAttachment pdfDocumentFileAttachment = new PdfDocumentFileAttachment(fileSpec);
                // The name key is taken from the even slot.
                pdfDocumentFileAttachment.NameKey = (namesArray[i] as Mivoza.Pdf.Core.Cos.PdfCosString);
                // Calling the base InsertItem skips this class's override, so pairs already read
                // from the tree are not inserted into the array a second time.
                base.InsertItem(i / 2, pdfDocumentFileAttachment);
            }
        }

        internal Mivoza.Pdf.Core.Cos.PdfCosArray NamesArray
        {
            get
            {
                return namesArray;
            }
        }

        /// <summary>
        /// Collects into a new array rather than reusing a node's own /Names array, so list inserts
        /// and removals change this flat copy, not the tree's nodes.
        /// </summary>
        private Mivoza.Pdf.Core.Cos.PdfCosArray FlattenNameTree(Mivoza.Pdf.Core.Cos.PdfCosDictionary root)
        {
            Mivoza.Pdf.Core.Cos.PdfCosArray pdfCosArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
            CollectNames(pdfCosArray, root);
            return pdfCosArray;
        }

        private void CollectNames(Mivoza.Pdf.Core.Cos.PdfCosArray target, Mivoza.Pdf.Core.Cos.PdfCosDictionary node)
        {
            CollectNames(target, node, new List<Mivoza.Pdf.Core.Cos.PdfCosDictionary>());
        }

        /// <summary>
        /// Matches by reference, not by content, so two distinct nodes with equal entries are each
        /// read.
        /// </summary>
        private static bool ContainsNode(List<Mivoza.Pdf.Core.Cos.PdfCosDictionary> visited, Mivoza.Pdf.Core.Cos.PdfCosDictionary node)
        {
            for (int i = 0; i < visited.Count; i++)
            {
                if (object.ReferenceEquals(visited[i], node))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Depth-first walk that adds a node's own /Names pairs before visiting its /Kids in array
        /// order. The visited list stops a node that appears twice, or a /Kids loop, from being
        /// read again: for root→A→root the walk returns at the second root. A kid that is not a
        /// dictionary arrives as null and is ignored.
        /// </summary>
        private void CollectNames(Mivoza.Pdf.Core.Cos.PdfCosArray target, Mivoza.Pdf.Core.Cos.PdfCosDictionary node, List<Mivoza.Pdf.Core.Cos.PdfCosDictionary> visited)
        {
            if (node == null || ContainsNode(visited, node))
            {
                return;
            }
            visited.Add(node);
            Mivoza.Pdf.Core.Cos.PdfCosArray pdfCosArray = node[Mivoza.Pdf.Core.PdfNames.Names] as Mivoza.Pdf.Core.Cos.PdfCosArray;
            if (pdfCosArray != null)
            {
                for (int i = 0; i < pdfCosArray.Length; i += 2)
                {
                    Mivoza.Pdf.Core.Cos.PdfCosString pdfCosString = pdfCosArray[i] as Mivoza.Pdf.Core.Cos.PdfCosString;
                    Mivoza.Pdf.Core.Cos.PdfCosDictionary pdfCosDictionary = pdfCosArray[i + 1] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                    // Pairs whose value is not a dictionary, or whose key is not a string, are
                    // dropped.
                    if (pdfCosDictionary != null && pdfCosString != null)
                    {
                        target.Add(pdfCosString);
                        target.Add(pdfCosDictionary);
                    }
                }
            }
            Mivoza.Pdf.Core.Cos.PdfCosArray pdfCosArray2 = node[Mivoza.Pdf.Core.PdfNames.Kids] as Mivoza.Pdf.Core.Cos.PdfCosArray;
            if (pdfCosArray2 != null)
            {
                for (int j = 0; j < pdfCosArray2.Length; j++)
                {
                    Mivoza.Pdf.Core.Cos.PdfCosDictionary kid = pdfCosArray2[j] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
                    CollectNames(target, kid, visited);
                }
            }
        }

        /// <summary>
        /// An item the list already finds by IndexOf is not added again, so one attachment never
        /// takes two pair slots. NameKey must not be null. An empty key is filled with the current
        /// tick count followed by the new count: ticks T and 3 items give "T3". Inserting at index
        /// 2 puts the key at slot 4 and the specification at slot 5, and later pairs shift by two.
        /// </summary>
        protected override void InsertItem(int index, PdfDocumentFileAttachment newItem)
        {
            if (base.IndexOf(newItem) == -1)
            {
                base.InsertItem(index, newItem);
                if (string.IsNullOrEmpty(newItem.NameKey.Value))
                {
                    newItem.NameKey.Value = DateTime.Now.Ticks.ToString() + base.Count.ToString();
                }
                namesArray.Insert(index * 2, newItem.NameKey);
                namesArray.Insert(index * 2 + 1, newItem.FileSpecification.DisconnectDockingPane);
                if (associatedFiles != null && associatedFiles.IndexOf(newItem.FileSpecification.DisconnectDockingPane) == -1)
                {
                    associatedFiles.Add(newItem.FileSpecification.DisconnectDockingPane);
                }
            }
        }

        /// <summary>
        /// Writes the new pair over slots 2i and 2i+1 and adds the specification to /AF if it is
        /// absent; the list's indexer setter and SortByName's swaps both end up here.
        /// </summary>
        protected override void SetItem(int index, PdfDocumentFileAttachment newItem)
        {
            base.SetItem(index, newItem);
            namesArray[index * 2] = newItem.NameKey;
            namesArray[index * 2 + 1] = newItem.FileSpecification.DisconnectDockingPane;
            if (associatedFiles != null && associatedFiles.IndexOf(newItem.FileSpecification.DisconnectDockingPane) == -1)
            {
                associatedFiles.Add(newItem.FileSpecification.DisconnectDockingPane);
            }
        }

        protected override void RemoveItem(int index)
        {
            PdfDocumentFileAttachment pdfDocumentFileAttachment = base[index];
            base.RemoveItem(index);
            // The odd slot goes first, because removing slot 2i first would slide the
            // specification into 2i, and the second call would then delete the next pair's key.
            namesArray.RemoveAt(index * 2 + 1);
            namesArray.RemoveAt(index * 2);
            if (associatedFiles != null && associatedFiles.IndexOf(pdfDocumentFileAttachment.FileSpecification.DisconnectDockingPane) != -1)
            {
                associatedFiles.Remove(pdfDocumentFileAttachment.FileSpecification.DisconnectDockingPane);
            }
        }

        protected override void ClearItems()
        {
            // Empties the whole /AF array, not only the entries this list added.
            namesArray.Clear();
            if (associatedFiles != null)
            {
                associatedFiles.Clear();
            }
            base.ClearItems();
        }

        /// <summary>
        /// Rewrites each key as its round trip through PdfDocEncoding, then bubble-sorts by ordinal
        /// comparison until a pass makes no swap. Each swap through the indexer runs SetItem, so
        /// the pair array ends in the same order as the list.
        /// </summary>
        internal void SortByName()
        {
            bool flag = false;
            Mivoza.Pdf.Pcl.PdfDocEncoding toggleImage = Mivoza.Pdf.Pcl.PdfDocEncoding.Instance;
            for (int i = 0; i < base.Count; i++)
            {
                base[i].NameKey.Value = toggleImage.GetString(toggleImage.GetBytes(base[i].NameKey.Value));
            }
            while (!flag)
            {
                flag = true;
                for (int j = 0; j < base.Count - 1; j++)
                {
                    if (string.CompareOrdinal(base[j].NameKey.Value, base[j + 1].NameKey.Value) > 0)
                    {
                        PdfDocumentFileAttachment pdfDocumentFileAttachment = base[j];
                        base[j] = base[j + 1];
                        base[j + 1] = pdfDocumentFileAttachment;
                        flag = false;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the first item whose key equals name exactly, or null when none does.
        /// </summary>
        public PdfDocumentFileAttachment this[string name]
        {
            get
            {
                PdfDocumentFileAttachment result = null;
                for (int i = 0; i < base.Count; i++)
                {
                    if (base[i].NameKey.Value == name)
                    {
                        result = base[i];
                        break;
                    }
                }
                return result;
            }
        }
    }
}
