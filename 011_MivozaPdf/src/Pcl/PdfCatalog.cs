namespace Mivoza.Pdf.Pcl
{
    using System.Collections.Generic;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;

    /// <summary>
    /// The document catalog, written as an indirect object, and the walks over the object graph
    /// below it.
    /// </summary>
    internal class PdfCatalog : PdfCosDictionaryContainer
    {
        internal PdfCatalog()
        {
        }

        /// <summary>
        /// Takes over the entries of the catalog read from a file; both share one item map.
        /// </summary>
        internal PdfCatalog(PdfCosDictionary catalog)
            : base(catalog.Items)
        {
        }

        /// <summary>
        /// The page dictionaries of the page tree, in page order.
        /// </summary>
        internal List<PdfCosDictionary> PageDictionaries
        {
            get
            {
                List<PdfCosDictionary> pages = new List<PdfCosDictionary>();
                CollectPages(this[PdfNames.Pages] as PdfCosDictionary, pages, new HashSet<PdfCosDictionary>());
                return pages;
            }
        }

        private static void CollectPages(PdfCosDictionary node, List<PdfCosDictionary> pages, HashSet<PdfCosDictionary> visited)
        {
            if (node == null || !visited.Add(node))
            {
                return;
            }

            PdfCosArray kids = node[PdfNames.Kids] as PdfCosArray;
            if (kids == null)
            {
                pages.Add(node);
                return;
            }

            for (int i = 0; i < kids.Length; i++)
            {
                CollectPages(kids[i] as PdfCosDictionary, pages, visited);
            }
        }

        /// <summary>
        /// The indirect objects of the document: the catalog and every indirect object reachable
        /// from it, in the order they are found.
        /// </summary>
        internal Dictionary<IIndirectObject, bool> ResolveAssembly()
        {
            return this.DeletePackage(this);
        }

        /// <summary>
        /// The indirect objects reachable from an object, itself included, in the order they are
        /// found.
        /// </summary>
        internal Dictionary<IIndirectObject, bool> DeletePackage(PdfCosObject root)
        {
            Dictionary<IIndirectObject, bool> objects = new Dictionary<IIndirectObject, bool>();
            Collect(root, objects, new HashSet<PdfCosObject>());
            return objects;
        }

        private static void Collect(PdfCosObject item, Dictionary<IIndirectObject, bool> objects, HashSet<PdfCosObject> visited)
        {
            if (item == null || !visited.Add(item))
            {
                return;
            }

            IIndirectObject indirect = item as IIndirectObject;
            if (indirect != null)
            {
                objects[indirect] = true;
            }

            PdfCosDictionary dictionary = item as PdfCosDictionary;
            if (dictionary != null)
            {
                foreach (KeyValuePair<PdfCosName, PdfCosObject> entry in dictionary.Items)
                {
                    Collect(entry.Value, objects, visited);
                }

                return;
            }

            PdfCosArray array = item as PdfCosArray;
            if (array != null)
            {
                for (int i = 0; i < array.Length; i++)
                {
                    Collect(array[i], objects, visited);
                }
            }
        }
    }
}
