using System.Collections.ObjectModel;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Spatial
{
	/// <summary>
	/// Represents collection of objects that describe unit to which an ISO 32000 spatial or geospatial measurement is expressed.
	/// </summary>
	public class PdfNumberFormatCollection : Collection<PdfNumberFormat>
	{
		private PdfCosArray cosArray;

		/// <summary>
		/// Initializes a new instance of PdfNumberFormatCollection object.
		/// </summary>
		public PdfNumberFormatCollection()
			: base()
		{
			this.cosArray = new PdfCosArray();
		}

		/// <summary>
		/// The items share the given array; entries that are not dictionaries are skipped without
		/// being added to the list.
		/// </summary>
		internal PdfNumberFormatCollection(PdfCosArray cosArray)
			: base()
		{
			this.cosArray = cosArray;

			for (int i = 0; i < cosArray.Length; i++)
			{
				PdfCosDictionary element = cosArray[i] as PdfCosDictionary;

				if (element != null)
				{
					PdfNumberFormat numberFormat = new PdfNumberFormat(element);

					// The base insert is called directly because the dictionary is already in the
					// array, so the override would look it up again for nothing.
					base.InsertItem(this.Count, numberFormat);
				}
			}
		}

		internal PdfCosArray CosArray
		{
			get
			{
				return this.cosArray;
			}
		}

		/// <summary>
		/// Inserts an existing PdfNumberFormat object into the PdfNumberFormatCollection.
		/// </summary>
		/// <param name="index">The zero-based index of the number format.</param>
		/// <param name="numberFormat">The PdfNumberFormat object to insert.</param>
		protected override void InsertItem(int index, PdfNumberFormat numberFormat)
		{
			base.InsertItem(index, numberFormat);

			// A dictionary already in the array is not inserted twice, which keeps the list and
			// the array the same length in the normal case.
			int result = this.cosArray.IndexOf(numberFormat.CosDictionary);

			if (result == -1)
			{
				this.cosArray.Insert(index, numberFormat.CosDictionary);
			}
		}

		/// <summary>
		/// Sets the PdfNumberFormat object at position index to the specified PdfNumberFormat object.
		/// </summary>
		/// <param name="index">Index into PdfNumberFormatCollection object.</param>
		/// <param name="viewport">PdfNumberFormat object.</param>
		protected override void SetItem(int index, PdfNumberFormat viewport)
		{
			// Replacing an item also replaces the old dictionary in the array at its position.
			PdfCosDictionary replaced = this[index].CosDictionary;

			base.SetItem(index, viewport);

			int position = this.cosArray.IndexOf(replaced);

			if (position != -1)
			{
				this.cosArray.Remove(replaced);
				this.cosArray.Insert(position, viewport.CosDictionary);
			}
		}

		/// <summary>
		/// Removes the PdfNumberFormat object at position index from the PdfNumberFormatCollection.
		/// </summary>
		/// <param name="index">Index into PdfNumberFormatCollection object.</param>
		protected override void RemoveItem(int index)
		{
			// The dictionary is captured before removal, because the item at this index is no
			// longer reachable afterwards.
			PdfCosDictionary removed = this[index].CosDictionary;

			base.RemoveItem(index);

			this.cosArray.Remove(removed);
		}

		/// <summary>
		/// Removes all elements from the PdfNumberFormatCollection object.
		/// </summary>
		protected override void ClearItems()
		{
			base.ClearItems();

			this.cosArray.Clear();
		}
	}
}
