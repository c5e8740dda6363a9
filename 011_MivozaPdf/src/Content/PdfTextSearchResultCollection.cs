using System.Collections.Generic;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// Matches of a text search, in page order.
	/// </summary>
	public class PdfTextSearchResultCollection : System.Collections.ObjectModel.ReadOnlyCollection<PdfTextSearchResult>
	{
		internal PdfTextSearchResultCollection(IList<PdfTextSearchResult> list) : base(list)
		{
		}
	}
}
