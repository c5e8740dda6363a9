using System;

namespace Mivoza.Pdf
{
	/// <summary>
	/// Specifies a visual style (using a collection of flags) which are applied to the outline item text.
	/// </summary>
	[Flags()]
	public enum PdfOutlineItemVisualStyle
	{
		/// <summary>
		/// Regular visual style.
		/// </summary>
		Regular,
		/// <summary>
		/// Italic visual style.
		/// </summary>
		Italic,
		/// <summary>
		/// Bold visual style.
		/// </summary>
		Bold
	}
}
