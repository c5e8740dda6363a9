using System.Collections.Generic;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// Text fragments of a page, in content-stream order.
	/// </summary>
	public class PdfTextFragmentCollection : System.Collections.ObjectModel.ReadOnlyCollection<PdfTextFragment>
	{
		internal PdfTextFragmentCollection(IList<PdfTextFragment> list) : base(list)
		{
		}
	}
}
