/*
 * Mirrors a COS array of output intent dictionaries as a list of PdfOutputIntent objects. Every
 * insert, replace, remove and clear is applied to the list and to the array at the same index.
 * This keeps the two aligned as long as all changes go through the collection.
 */
using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf
{
	public class PdfOutputIntentCollection: Collection<PdfOutputIntent>
	{
		 /// <summary>
        /// PDF array cos object.
        /// </summary>
        private PdfCosArray _arr;

        #region Public

        /// <summary>
        /// Public empty collection constructor.
        /// </summary>
        public PdfOutputIntentCollection()
        {
            _arr = new PdfCosArray();
        }

        #endregion

        #region Internal

        /// <summary>
        /// Internal collection constructor;        
        /// </summary>
        internal PdfOutputIntentCollection(PdfCosArray arr)
        {
            _arr = arr;

            // Entries that are not dictionaries are skipped. base.InsertItem is called directly
            // because the dictionaries are already in the array, and the override would insert
            // them a second time.
            for (int i = 0; i < arr.Length; ++i)
            {
                PdfCosDictionary dic = arr[i] as PdfCosDictionary;

                if (dic != null)
                {
                    PdfOutputIntent c = new PdfOutputIntent(dic);

                    base.InsertItem(this.Count, c);
                }
            }
        }

        /// <summary>
        /// Internal property, gets or sets PdfCosArray object to which this collection
        /// contains items.
        /// </summary>
        internal PdfCosArray CosArray
        {
            get
            {
                return _arr;
            }

            set
            {
                _arr = value;
            }
        }

        #endregion

        #region Protected

        protected override void InsertItem(int index, PdfOutputIntent newItem)
        {
            // An intent already in the list is ignored without error, so the same object is not
            // added to the array twice.
            if (this.IndexOf(newItem) == -1)
            {
                base.InsertItem(index, newItem);
                _arr.Insert(index, newItem.OutputIntentDictionary);
            }
        }

        protected override void SetItem(int index, PdfOutputIntent newItem)
        {
            // Unlike insertion, replacement does not check whether the intent is already present.
            base.SetItem(index, newItem);

            _arr[index] = newItem.OutputIntentDictionary;
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);

            _arr.RemoveAt(index);
        }

        protected override void ClearItems()
        {
            base.ClearItems();

            _arr.Clear();
        }

        #endregion
	}
}
