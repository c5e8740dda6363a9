namespace Mivoza.Pdf.Graphics
{
	using System.Collections.ObjectModel;
	using Mivoza.Pdf.Core.Cos;

	/// <summary>
	/// Represents a collection of alternate images.
	/// </summary>
	public class PdfAlternateImageCollection : Collection<PdfAlternateImage>
	{
		/// <summary>
		/// This array is kept in step with the collection's items, index for index. It is what the
		/// image writes under its Alternates entry.
		/// </summary>
		private PdfCosArray alternates;

		/// <summary>
		/// Constructs new alternate images collection.
		/// </summary>
		public PdfAlternateImageCollection()
		{
			this.alternates = new PdfCosArray();
		}

		/// <summary>
		/// Returns the COS array representation of this object.
		/// </summary>
		internal PdfCosArray CosArray
		{
			get { return this.alternates; }
		}

		/// <summary>
		/// Inserts alternate image at a specified index.
		/// </summary>
		protected override void InsertItem(int index, PdfAlternateImage alternateImage)
		{
			// If an alternate's dictionary is already present, the insert is silently dropped, so
			// neither the list nor the array gets a duplicate. A null item throws here.
			if (this.alternates.IndexOf(alternateImage.CosDictionary) == -1)
            {
                base.InsertItem(index, alternateImage);
                this.alternates.Insert(index, alternateImage.CosDictionary);
            }
		}

		/// <summary>
		/// Replaces the alternate at the specified index.
		/// </summary>
		protected override void SetItem(int index, PdfAlternateImage alternateImage)
		{
			base.SetItem(index, alternateImage);
			// This keeps the array in step with the list at the same index. Unlike insert, it does
			// not check for duplicates.
			this.alternates[index] = alternateImage.CosDictionary;
		}

		/// <summary>
		/// Removes the element at the specified index of the collection.
		/// </summary>
		protected override void RemoveItem(int index)
		{
			// The item is read before it is removed so that its dictionary can still be taken out
			// of the array afterwards.
			PdfAlternateImage removedImage = base[index];
			base.RemoveItem(index);
			// The array entry is removed by value rather than by index, so it relies on each
			// dictionary being present only once.
			this.alternates.Remove(removedImage.CosDictionary);
		}

		/// <summary>
		/// Removes all elements from the collection.
		/// </summary>
		protected override void ClearItems()
		{
			base.ClearItems();
			this.alternates.Clear();
		}
	}
}
