using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// Represents collections of the embedded images.
	/// </summary>
	public class PdfVisualImageCollection : ReadOnlyCollection<PdfVisualImage> 
	{
		/// <summary>
		/// Wraps the caller's list without copying, so later changes to that list show through.
		/// </summary>
		internal PdfVisualImageCollection(IList<PdfVisualImage> list) : base(list) { }
	}
}
