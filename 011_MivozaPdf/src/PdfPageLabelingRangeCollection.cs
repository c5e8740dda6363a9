/*
 * Mirrors a document catalog's page-label number tree as an ordered list of labeling ranges and
 * keeps the list and the tree's Nums array in step. The constructor walks any existing tree once
 * to fill the list, without writing anything back. Each later insert, replace or remove first
 * collapses a tree that has Kids into one flat Nums array built from the current list. After that,
 * list index i maps to array slots 2i and 2i+1 before the edit is copied there.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf
{
	public class PdfPageLabelingRangeCollection : Collection<PdfPageLabelingRange>
	{
		/// <summary>
		/// Catalog whose PageLabels entry is read and replaced, so later edits reach the same
		/// document.
		/// </summary>
		private PdfCosDictionary catalog;

		internal PdfPageLabelingRangeCollection(PdfCosDictionary catalog)
		{
			this.catalog = catalog;
			PdfCosDictionary pageLabels = catalog[PdfNames.PageLabels] as PdfCosDictionary;
			if (pageLabels != null)
			{
				LoadRanges(pageLabels);
			}
		}

		/// <summary>
		/// Visits kid nodes depth-first before this node's own Nums, so ranges are appended in tree
		/// order. Nums holds pairs: [0 A 4 B] adds ranges starting at pages 0 and 4, and the Length
		/// - 1 bound skips a trailing unpaired element.
		/// </summary>
		private void LoadRanges(PdfCosDictionary node)
		{
			PdfCosArray kids = node[PdfNames.Kids] as PdfCosArray;
			int i;
			PdfCosDictionary kid;
			if (kids != null)
			{
				for (i = 0; i < kids.Length; i++)
				{
					kid = kids[i] as PdfCosDictionary;
					if (kid != null)
					{
						LoadRanges(kid);
					}
				}
			}
			PdfCosArray nums = node[PdfNames.Nums] as PdfCosArray;
			if (nums != null)
			{
				for (int j = 0; j < nums.Length - 1; j += 2)
				{
					int pageNumber = nums.GetElementAsInteger(j);
					PdfCosDictionary labelDictionary = nums[j + 1] as PdfCosDictionary;
					PdfPageLabelingRange range = new PdfPageLabelingRange(labelDictionary);
					range.DocumentPageNumber = pageNumber;
					// Calls the base directly so that loading skips the override, which would
					// flatten the tree and write back into Nums.
					base.InsertItem(base.Count, range);
				}
			}
		}

		/// <summary>
		/// Returns the flat Nums array of PageLabels and creates the dictionary and the array only
		/// when create is true; otherwise it returns null if either is absent.
		/// </summary>
		private PdfCosArray GetNumsArray(bool create)
		{
			PdfCosArray nums = null;
			PdfCosDictionary pageLabels = this.catalog[PdfNames.PageLabels] as PdfCosDictionary;
			if (pageLabels == null)
			{
				if (create)
				{
					pageLabels = new PdfCosDictionaryContainer();
					this.catalog[PdfNames.PageLabels] = pageLabels;
				}
			}
			if (pageLabels != null)
			{
				nums = pageLabels[PdfNames.Nums] as PdfCosArray;
				if (nums == null)
				{
					if (create)
					{
						nums = new PdfCosArray();
						pageLabels[PdfNames.Nums] = nums;
					}
				}
			}
			return nums;
		}

		protected override void InsertItem(int index, PdfPageLabelingRange newItem)
		{
			if (newItem == null)
			{
				throw new ArgumentNullException("PageLabelingRange");
			}
			// Flattening runs before the list changes, so the rebuilt array matches the old
			// indices that the pair insert below relies on.
			FlattenPageLabels();
			base.InsertItem(index, newItem);
			PdfCosArray nums = GetNumsArray(true);
			nums.Insert(2 * index, new PdfCosNumber((double)newItem.DocumentPageNumber));
			nums.Insert(2 * index + 1, newItem.RangeDictionary);
		}

		protected override void SetItem(int index, PdfPageLabelingRange newItem)
		{
			if (newItem == null)
			{
				throw new ArgumentNullException("PageLabelingRange");
			}
			FlattenPageLabels();
			base.SetItem(index, newItem);
			PdfCosArray nums = GetNumsArray(true);
			nums[2 * index] = new PdfCosNumber((double)newItem.DocumentPageNumber);
			nums[2 * index + 1] = newItem.RangeDictionary;
		}

		protected override void RemoveItem(int index)
		{
			FlattenPageLabels();
			base.RemoveItem(index);
			PdfCosArray nums = GetNumsArray(false);
			if (nums != null)
			{
				nums.RemoveAt(2 * index);
				// Removing at the same slot twice takes out the number and then the dictionary
				// that shifted into its place.
				nums.RemoveAt(2 * index);
			}
		}

		/// <summary>
		/// Does nothing unless PageLabels has a Kids array. Otherwise it replaces the whole
		/// PageLabels dictionary with one that holds only a Nums array rebuilt from the list.
		/// </summary>
		private void FlattenPageLabels()
		{
			PdfCosDictionary pageLabels = this.catalog[PdfNames.PageLabels] as PdfCosDictionary;
			if (pageLabels == null || (pageLabels[PdfNames.Kids] as PdfCosArray) == null)
			{
				return;
			}
			PdfCosArray nums = new PdfCosArray();
			for (int i = 0; i < base.Count; i++)
			{
				nums.Insert(2 * i, new PdfCosNumber((double)this[i].DocumentPageNumber));
				nums.Insert(2 * i + 1, this[i].RangeDictionary);
			}
			pageLabels = new PdfCosDictionaryContainer();
			pageLabels[PdfNames.Nums] = nums;
			this.catalog[PdfNames.PageLabels] = pageLabels;
		}

		protected override void ClearItems()
		{
			base.ClearItems();
			PdfCosArray nums = GetNumsArray(false);
			if (nums != null)
			{
				nums.Clear();
			}
		}
	}
}
