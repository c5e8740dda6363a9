using System.Collections.Generic;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// Words of a page, in reading order.
	/// </summary>
	public class PdfTextWordCollection : System.Collections.ObjectModel.ReadOnlyCollection<PdfTextWord>
	{
		internal PdfTextWordCollection(IList<PdfTextWord> list) : base(list)
		{
		}
	}
}
