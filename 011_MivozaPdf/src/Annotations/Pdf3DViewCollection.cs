/*
 * Keeps a list of Pdf3DView objects and the PDF array of view dictionaries in step, so each list
 * change is applied to the array as well. Existing dictionary entries are loaded once in the
 * constructor through the base insert, which leaves the array untouched. A view whose dictionary
 * is already in the array is silently not added.
 */
using System;
using System.Collections.ObjectModel;
using Mivoza.Pdf.Core.Cos;
namespace Mivoza.Pdf.Annotations
{
	public class Pdf3DViewCollection : Collection<Pdf3DView>
	{
		private PdfCosArray array;
		internal Pdf3DViewCollection(PdfCosArray array)
		{
			this.array = array;
			for (int i = 0; i < array.Length; i++)
			{
				// Elements that are not dictionaries are skipped and get no wrapper.
				PdfCosDictionary pdfCosDictionary = array[i] as PdfCosDictionary;
				if (pdfCosDictionary != null)
				{
					Pdf3DView item = new Pdf3DView(pdfCosDictionary);
					base.InsertItem(Count, item);
				}
			}
		}
		protected override void InsertItem(int index, Pdf3DView newItem)
		{
			// Matches by the view's dictionary, so adding the same view twice is ignored.
			if (array.IndexOf(newItem.CleanWindow) == -1)
			{
				base.InsertItem(index, newItem);
				array.Insert(index, newItem.CleanWindow);
			}
		}
		protected override void SetItem(int index, Pdf3DView newItem)
		{
			base.SetItem(index, newItem);
			array[index] = newItem.CleanWindow;
		}
		protected override void RemoveItem(int index)
		{
			// The dictionary is read before the base removal, because afterwards the index no
			// longer refers to this view.
			PdfCosDictionary removed = base[index].CleanWindow;
			base.RemoveItem(index);
			array.Remove(removed);
		}
		protected override void ClearItems()
		{
			base.ClearItems();
			array.Clear();
		}
	}
}
