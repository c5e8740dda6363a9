/*
 * An ordered, indexable list of content stream operators that adds nothing to Collection<T>.
 */
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfContentStreamOperatorCollection : Collection<PdfContentStreamOperator>
	{
	}
}
