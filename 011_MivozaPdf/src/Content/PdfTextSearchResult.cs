namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// A match of a text search: the text found and the fragment parts it covers.
	/// </summary>
	public class PdfTextSearchResult
	{
		internal PdfTextSearchResult(string text)
		{
			this.Text = text;
		}

		public string Text { get; private set; }

		public PdfTextFragmentCollection TextFragments { get; internal set; }
	}
}
