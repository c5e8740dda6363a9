using System.Collections.ObjectModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents type 3 font glyph collection.
	/// </summary>
	public class PdfType3GlyphCollection : Collection<PdfType3Glyph>
	{
        private PdfType3Font font;
        private PdfCosDictionary charProcs;
		#region Constructors

		internal PdfType3GlyphCollection(PdfType3Font font)
		{
			this.font = font;
			charProcs = this.font.CosDictionary[PdfNames.CharProcs] as PdfCosDictionary;
		}

		#endregion Constructors

		#region Methods

		#region Protected

		/// <summary>
		/// Inserts an item into the collection at the specified index.
		/// </summary>
		/// <param name="index">The zero-based index at which newItem should be inserted.</param>
		/// <param name="newItem">The object to insert.</param>
		protected override void InsertItem(int index, PdfType3Glyph newItem)
		{
			base.InsertItem(index, newItem);

			string format = "/{0:x02}";
            string key; object[] args = new object[1]; args[0] = newItem.CharCode; key = string.Format(format, args);
			this.charProcs[key] = newItem.ContentStreamContainer;
		}

		/// <summary>
		/// Sets the value at the specified index.
		/// </summary>
		/// <param name="index">The zero-based index at which newItem should be inserted.</param>
		/// <param name="newItem">The object to insert.</param>
		protected override void SetItem(int index, PdfType3Glyph newItem)
		{
			base.SetItem(index, newItem);

			string format = "/{0:x02}";
            string key; object[] args = new object[1]; args[0] = newItem.CharCode; key = string.Format(format, args);
            this.charProcs[key] = newItem.ContentStreamContainer;
		}

		/// <summary>
		/// Removes item at the specified index.
		/// </summary>
		/// <param name="index">The zero-based index of the element to remove.</param>
		protected override void RemoveItem(int index)
		{
			PdfType3Glyph item = this[index];

			base.RemoveItem(index);

			string format = "/{0:x02}";
            string key; object[] args = new object[1]; args[0] = item.CharCode; key = string.Format(format, args);
			charProcs.RemoveKey(key);
		}

		/// <summary>
		/// Removes all items from collection.
		/// </summary>
		protected override void ClearItems()
		{
			base.ClearItems();
			charProcs.Items.Clear();
		}

		#endregion Protected
		#endregion Methods
	}
}
