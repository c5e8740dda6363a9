/*
 * Read-only list of visual objects, such as a form XObject's contents; only the assembly can
 * create one, and it wraps the given list without copying it.
 */
using System.Collections.Generic;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfVisualObjectCollection : System.Collections.ObjectModel.ReadOnlyCollection<PdfVisualObject>
	{
		internal PdfVisualObjectCollection(IList<PdfVisualObject> list) : base(list)
		{
		}
	}
}
