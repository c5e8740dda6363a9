/*
 * Keeps a list of cross sections in step with the /SA array of a parent dictionary, so each list
 * position holds the wrapper of the dictionary at the same array position. The constructor wraps
 * every dictionary already in /SA. The overrides mirror each insert, replace, remove and clear
 * into that array, creating it on first need and setting it to null when it empties.
 */
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Annotations {

	public class Pdf3DCrossSectionCollection : Collection<Pdf3DCrossSection> {

		private Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary;

		internal Pdf3DCrossSectionCollection(Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary) {
			this.cosDictionary = cosDictionary;
			Mivoza.Pdf.Core.Cos.PdfCosArray saArray = cosDictionary.GetKeyValueAsArray("/SA", null) as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (saArray != null) {
				for (int i = 0; i < saArray.Length; ++i) {
					Mivoza.Pdf.Core.Cos.PdfCosDictionary csDict = saArray[i] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
					if (csDict != null) {
						Pdf3DCrossSection prop = new Pdf3DCrossSection(csDict);
						// Calls the base method so the override does not run, since the override
						// would find this dictionary already in /SA and skip the item.
						base.InsertItem(Count, prop);
					}
				}
			}
		}

		protected override void InsertItem(int index, Pdf3DCrossSection newItem) {
			Mivoza.Pdf.Core.Cos.PdfCosArray saArray = cosDictionary.GetKeyValueAsArray("/SA", null) as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (saArray == null) {
				saArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
				cosDictionary[Mivoza.Pdf.Core.PdfNames.SA] = saArray;
			}
			// A section whose dictionary is already in /SA is ignored, leaving both the list and
			// the array unchanged.
			if (saArray.IndexOf(newItem.DisableActivator) == -1) {
				base.InsertItem(index, newItem);
				saArray.Insert(index, newItem.DisableActivator);
			}
		}

		protected override void SetItem(int index, Pdf3DCrossSection newItem) {
			Mivoza.Pdf.Core.Cos.PdfCosArray saArray = cosDictionary.GetKeyValueAsArray("/SA", null) as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (saArray == null) {
				saArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
				cosDictionary[Mivoza.Pdf.Core.PdfNames.SA] = saArray;
			}
			base.SetItem(index, newItem);
			// Writes to the same index as the list, relying on both staying aligned.
			saArray[index] = newItem.DisableActivator;
		}

		protected override void RemoveItem(int index) {
			Pdf3DCrossSection oldItem = base[index];
			base.RemoveItem(index);
			Mivoza.Pdf.Core.Cos.PdfCosArray saArray = cosDictionary[Mivoza.Pdf.Core.PdfNames.SA] as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (saArray != null) {
				saArray.Remove(oldItem.DisableActivator);
				if (saArray.Length == 0)
					cosDictionary[Mivoza.Pdf.Core.PdfNames.SA] = null;
			}
		}

		protected override void ClearItems() {
			base.ClearItems();
			cosDictionary[Mivoza.Pdf.Core.PdfNames.SA] = null;
		}
	}
}
