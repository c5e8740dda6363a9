/*
 * Ordered list of formatted blocks, creatable only inside this assembly.
 */
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Graphics.FormattedContent
{
	/// <summary>
	/// Represents formatted block collection.
	/// </summary>
	public class PdfFormattedBlockCollection : Collection<PdfFormattedBlock>
	{
		#region Constructors

		internal PdfFormattedBlockCollection() { }

		#endregion Constructors
	}
}
