namespace Mivoza.Pdf.Actions
{
	/// <summary>
	/// Specifies the type of action that this PdfNamedAction represents.
	/// </summary>
	public enum PdfActionName
	{
		/// <summary>
		/// Go to the next page of the document.
		/// </summary>
		NextPage,

		/// <summary>
		/// Go to the previous page of the document.
		/// </summary>
		PrevPage,

		/// <summary>
		/// Go to the first page of the document.
		/// </summary>
		FirstPage,

		/// <summary>
		/// Go to the last page of the document.
		/// </summary>
		LastPage,

		/// <summary>
		/// Print the document.
		/// </summary>
		Print
	}
}
