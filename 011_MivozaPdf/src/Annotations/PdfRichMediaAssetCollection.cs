/*
 * Keeps a list of rich media assets in step with a /Names array in its own dictionary. Each asset
 * takes two array slots: a string with its name, then its DisableActivator.DisconnectDockingPane
 * value. Loading from an existing dictionary reads the pairs into the list without touching the
 * array. Inserts, replacements, removals and clears through the Collection<T> API then edit the
 * array and the list together, so item k matches slots 2k and 2k+1 as long as the array is only
 * edited here.
 */
using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    public class PdfRichMediaAssetCollection : Collection<PdfRichMediaAsset>
    {
        private PdfCosDictionary _dictionary;

        /// <summary>
        /// New collections start with an empty /Names array, which every override below casts and
        /// uses without a null check.
        /// </summary>
        internal PdfRichMediaAssetCollection()
        {
            _dictionary = new PdfCosDictionaryContainer();
            _dictionary[PdfNames.Names] = new PdfCosArray();
        }

        internal PdfRichMediaAssetCollection(PdfCosDictionary dictionary)
        {
            _dictionary = dictionary;
            // A missing or non-array /Names entry is replaced by an empty array, so the overrides
            // always find an array.
            PdfCosArray namesArray = _dictionary[PdfNames.Names] as PdfCosArray;
            if (namesArray == null)
            {
                namesArray = new PdfCosArray();
                dictionary[PdfNames.Names] = namesArray;
            }

            int index = 0;
            // Walks the array in pairs, and integer division drops a trailing odd element, so
            // Length 5 gives 2 pairs. A pair is skipped if its first element is not a string or
            // its second is not a dictionary, and index counts only the pairs kept.
            for (int i = 0; i < namesArray.Length / 2; i++)
            {
                PdfCosString nameString = namesArray[2 * i] as PdfCosString;

                if (nameString != null)
                {
                    PdfCosDictionary fileSpecDictionary = namesArray[2 * i + 1] as PdfCosDictionary;

                    if (fileSpecDictionary != null)
                    {
                        PdfRichMediaAsset richMediaAsset = new PdfRichMediaAsset(nameString.Value, fileSpecDictionary);
                        // Calls the base method directly, because the override would find the
                        // dictionary already in the array and skip the item.
                        base.InsertItem(index++, richMediaAsset);
                    }
                }
            }

        }

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return _dictionary;
            }
        }

        protected override void InsertItem(int index, PdfRichMediaAsset newItem)
        {
            PdfCosArray namesArray = _dictionary[PdfNames.Names] as PdfCosArray;

            // If IndexOf finds the asset's value already in the array, nothing happens and no
            // exception is thrown. Otherwise the pair goes in at 2*index and later pairs shift up
            // by two.
            if (namesArray.IndexOf(newItem.DisableActivator.DisconnectDockingPane) == -1)
            {
                namesArray.Insert(2 * index, new PdfCosString(newItem.AssetName));
                namesArray.Insert(2 * index + 1, newItem.DisableActivator.DisconnectDockingPane);

                base.InsertItem(index, newItem);
            }
        }

        protected override void SetItem(int index, PdfRichMediaAsset newItem)
        {
            PdfCosArray namesArray = _dictionary[PdfNames.Names] as PdfCosArray;

            // Uses the same duplicate test as InsertItem, so when the slot already holds this same
            // value the replacement is skipped too.
            if (namesArray.IndexOf(newItem.DisableActivator.DisconnectDockingPane) == -1)
            {
                namesArray[2 * index] = new PdfCosString(newItem.AssetName);
                namesArray[2 * index + 1] = newItem.DisableActivator.DisconnectDockingPane;

                base.SetItem(index, newItem);
            }
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);

            PdfCosArray namesArray = _dictionary[PdfNames.Names] as PdfCosArray;
            // The value at 2*index+1 is removed before the name at 2*index, so the first removal
            // does not shift the second; for index 1 that is slot 3, then slot 2.
            namesArray.RemoveAt(2 * index + 1);
            namesArray.RemoveAt(2 * index);
        }

        protected override void ClearItems()
        {
            PdfCosArray namesArray = _dictionary[PdfNames.Names] as PdfCosArray;
            // Empties the whole array, including any pairs the loading constructor skipped.
            namesArray.Clear();

            base.ClearItems();
        }
    }
}
