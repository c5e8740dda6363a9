using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Graphics.Text
{
	/// <summary>
	/// PDF text line collection.
	/// </summary>
	public class PdfTextLineCollection : ReadOnlyCollection<PdfTextLine>
	{
		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		/// <param name="lines">Sequence of existing lines.</param>
		internal PdfTextLineCollection(IList<PdfTextLine> lines) : base(lines)
		{
		}
	}
}
