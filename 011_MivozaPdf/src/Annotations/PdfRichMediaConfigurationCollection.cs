/*
 * Keeps a list of rich media configurations in step with the Configurations array of the owning
 * content dictionary. The constructor wraps the dictionaries already in the array, and each
 * insert, replace, remove or clear on the list is repeated on the array at the same index.
 */
using System.Collections.ObjectModel;

using Mivoza.Pdf;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Annotations
{
	public class PdfRichMediaConfigurationCollection : Collection<PdfRichMediaConfiguration>
	{

		#region Private Fields

		PdfRichMediaContent content;

		#endregion

		#region Internal Constructors

		internal PdfRichMediaConfigurationCollection(PdfRichMediaContent content, PdfRichMediaAssetCollection assets)
		{
			this.content = content;
			// A missing or non-array entry is replaced by a fresh empty array, so the overrides
			// below find one after construction.
			PdfCosArray configurations = content.CosDictionary[PdfNames.Configurations] as PdfCosArray;
			if (configurations == null)
			{
				configurations = new PdfCosArray();
				content.CosDictionary[PdfNames.Configurations] = configurations;
			}
			int count = 0;
			// Entries that are not dictionaries are skipped, and count tracks only the wrapped
			// ones, so list positions stay dense.
			for (int i = 0; i < configurations.Length; i++)
			{
				PdfCosDictionary cfg = configurations[i] as PdfCosDictionary;
				if (cfg != null)
				{
					PdfRichMediaConfiguration configuration = new PdfRichMediaConfiguration(cfg, assets);
					// Calls the base method directly, because the override would add the same
					// dictionary to the array a second time.
					base.InsertItem(count, configuration);
					count++;
				}
			}
		}

		#endregion

		#region Protected Methods

		protected override void InsertItem(int index, PdfRichMediaConfiguration newItem)
		{
			// An item already in the list is ignored, so adding the same configuration twice
			// leaves one entry in both the list and the array.
			if (IndexOf(newItem) == -1)
			{
				PdfCosArray configurations = content.CosDictionary[PdfNames.Configurations] as PdfCosArray;
				if (configurations == null)
				{
					configurations = new PdfCosArray();
					content.CosDictionary[PdfNames.Configurations] = configurations;
				}

				//insert item
				base.InsertItem(index, newItem);

				// Inserted at the same index, so the array keeps the list's order.
				configurations.Insert(index, newItem.CosDictionary);
			}
		}

		protected override void SetItem(int index, PdfRichMediaConfiguration newItem)
		{
			base.SetItem(index, newItem);

			PdfCosArray configurations = content.CosDictionary[PdfNames.Configurations] as PdfCosArray;
			if (configurations == null)
			{
				configurations = new PdfCosArray();
				content.CosDictionary[PdfNames.Configurations] = configurations;
			}

			configurations[index] = newItem.CosDictionary;
		}

		protected override void RemoveItem(int index)
		{
			base.RemoveItem(index);

			PdfCosArray configurations = content.CosDictionary[PdfNames.Configurations] as PdfCosArray;
			if (configurations != null)
			{
				configurations.RemoveAt(index);
			}
		}

		protected override void ClearItems()
		{
			// Assigning null to the key drops the array; the next insert or replace creates a new
			// one.
			content.CosDictionary[PdfNames.Configurations] = null;
			base.ClearItems();
		}

		#endregion

	}

}
