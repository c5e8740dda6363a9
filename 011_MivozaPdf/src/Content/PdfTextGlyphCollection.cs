using System.Collections.Generic;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// The glyphs of a text fragment, in the order they were shown.
	/// </summary>
	public class PdfTextGlyphCollection : System.Collections.ObjectModel.ReadOnlyCollection<PdfTextGlyph>
	{
		internal PdfTextGlyphCollection(IList<PdfTextGlyph> list) : base(list)
		{
		}

		/// <summary>
		/// Inserts a glyph at the index.
		/// </summary>
		internal void ShowTemplate(int index, PdfTextGlyph glyph)
		{
			this.Items.Insert(index, glyph);
		}

		/// <summary>
		/// Removes the glyph at the index.
		/// </summary>
		internal void DisableActivator(int index)
		{
			this.Items.RemoveAt(index);
		}
	}
}
