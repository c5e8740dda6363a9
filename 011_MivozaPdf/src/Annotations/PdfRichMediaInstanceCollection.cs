/*
 * Mirrors a list of rich media instances onto the Instances array of a configuration dictionary.
 * Construction wraps each dictionary in the array, and later list edits are copied to the array at
 * the same index, creating the array when it is absent.
 */
using System.Collections.ObjectModel;

using Mivoza.Pdf;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Annotations
{
	public class PdfRichMediaInstanceCollection : Collection<PdfRichMediaInstance>
	{

		#region Private Fields

		PdfRichMediaConfiguration configuration;

		#endregion

		#region Internal Constructors

		internal PdfRichMediaInstanceCollection(PdfRichMediaConfiguration configuration, PdfRichMediaAssetCollection assets)
		{
			this.configuration = configuration;
			PdfCosArray instances = configuration.CosDictionary[PdfNames.Instances] as PdfCosArray;
			if (instances == null)
			{
				instances = new PdfCosArray();
				configuration.CosDictionary[PdfNames.Instances] = instances;
			}
			// Non-dictionary entries are skipped, and count gives each wrapped instance the next
			// free list position.
			int count = 0;
			for (int i = 0; i < instances.Length; i++)
			{
				PdfCosDictionary inst = instances[i] as PdfCosDictionary;
				if (inst != null)
				{
					PdfRichMediaInstance instance = new PdfRichMediaInstance(inst, assets);
					// Goes through the base method so the dictionary, which is already in the
					// array, is not inserted again by the override.
					base.InsertItem(count, instance);
					count++;
				}
			}
		}

		#endregion

		#region Protected Methods

		protected override void InsertItem(int index, PdfRichMediaInstance newItem)
		{
			// Inserting an instance the list already holds does nothing.
			if (IndexOf(newItem) == -1)
			{
				PdfCosArray instances = configuration.CosDictionary[PdfNames.Instances] as PdfCosArray;
				if (instances == null)
				{
					instances = new PdfCosArray();
					configuration.CosDictionary[PdfNames.Instances] = instances;
				}

				//insert item
				base.InsertItem(index, newItem);

				// Inserted at the same index, so the array keeps the list's order.
				instances.Insert(index, newItem.CosDictionary);
			}
		}

		protected override void SetItem(int index, PdfRichMediaInstance newItem)
		{
			base.SetItem(index, newItem);

			PdfCosArray instances = configuration.CosDictionary[PdfNames.Instances] as PdfCosArray;
			if (instances == null)
			{
				instances = new PdfCosArray();
				configuration.CosDictionary[PdfNames.Instances] = instances;
			}

			// Replaces the array entry at the same position so the list and the array keep
			// matching.
			instances[index] = newItem.CosDictionary;
		}

		protected override void RemoveItem(int index)
		{
			base.RemoveItem(index);

			PdfCosArray instances = configuration.CosDictionary[PdfNames.Instances] as PdfCosArray;
			instances.RemoveAt(index);
		}

		protected override void ClearItems()
		{
			// Clearing assigns null to the key, and a later insert or replace creates a fresh
			// array.
			configuration.CosDictionary[PdfNames.Instances] = null;
			base.ClearItems();
		}

		#endregion

	}

}
