/*
 * Read-only view over a list of path segments; only the assembly can create it, and it wraps the
 * given list instead of copying it.
 */
using System.Collections.Generic;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfPathItemCollection : System.Collections.ObjectModel.ReadOnlyCollection<PdfPathItem>
	{
		internal PdfPathItemCollection(IList<PdfPathItem> list) : base(list)
		{
		}
	}
}
