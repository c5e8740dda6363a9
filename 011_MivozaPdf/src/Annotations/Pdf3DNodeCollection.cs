/*
 * Keeps a list of nodes in step with the /NA array of a parent dictionary, position for position.
 * The constructor wraps each dictionary found in /NA and skips entries that are not dictionaries.
 * Inserts, replacements, removals and clears are then copied into the array, which is created when
 * first needed and set to null once emptied.
 */
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Annotations {

	public class Pdf3DNodeCollection : Collection<Pdf3DNode> {

		private Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary;

		internal Pdf3DNodeCollection(Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary) {
			this.cosDictionary = cosDictionary;
			Mivoza.Pdf.Core.Cos.PdfCosArray naArray = cosDictionary.GetKeyValueAsArray("/NA", null) as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (naArray != null) {
				for (int i = 0; i < naArray.Length; ++i) {
					Mivoza.Pdf.Core.Cos.PdfCosDictionary ndDict = naArray[i] as Mivoza.Pdf.Core.Cos.PdfCosDictionary;
					if (ndDict != null) {
						Pdf3DNode prop = new Pdf3DNode(ndDict);
						// Goes straight to the base method because the override would see the
						// dictionary already present in /NA and drop the node.
						base.InsertItem(Count, prop);
					}
				}
			}
		}

		protected override void InsertItem(int index, Pdf3DNode newItem) {
			Mivoza.Pdf.Core.Cos.PdfCosArray naArray = cosDictionary.GetKeyValueAsArray("/NA", null) as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (naArray == null) {
				naArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
				cosDictionary[Mivoza.Pdf.Core.PdfNames.NA] = naArray;
			}
			// Adding a node whose dictionary is already in /NA changes nothing, so the same node
			// cannot appear twice.
			if (naArray.IndexOf(newItem.DisableActivator) == -1) {
				base.InsertItem(index, newItem);
				naArray.Insert(index, newItem.DisableActivator);
			}
		}

		protected override void SetItem(int index, Pdf3DNode newItem) {
			Mivoza.Pdf.Core.Cos.PdfCosArray naArray = cosDictionary.GetKeyValueAsArray("/NA", null) as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (naArray == null) {
				naArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
				cosDictionary[Mivoza.Pdf.Core.PdfNames.NA] = naArray;
			}
			base.SetItem(index, newItem);
			// Replaces at the same index in both the list and the array, relying on their
			// positions staying aligned.
			naArray[index] = newItem.DisableActivator;
		}

		protected override void RemoveItem(int index) {
			Pdf3DNode oldItem = base[index];
			base.RemoveItem(index);
			Mivoza.Pdf.Core.Cos.PdfCosArray naArray = cosDictionary.GetKeyValueAsArray("/NA", null) as Mivoza.Pdf.Core.Cos.PdfCosArray;
			if (naArray != null) {
				naArray.Remove(oldItem.DisableActivator);
				if (naArray.Length == 0)
					cosDictionary[Mivoza.Pdf.Core.PdfNames.NA] = null;
			}
		}

		protected override void ClearItems() {
			base.ClearItems();
			cosDictionary[Mivoza.Pdf.Core.PdfNames.NA] = null;
		}

	}

}
