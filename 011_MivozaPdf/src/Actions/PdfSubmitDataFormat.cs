namespace Mivoza.Pdf.Actions
{
	/// <summary>
	/// Represents the possible formats for submitting data from fields in an acroform on detail page.
	/// </summary>
	public enum PdfSubmitDataFormat
	{
		/// <summary>
		/// HTML Form Format.
		/// </summary>
		HTML,
		/// <summary>
		/// Forms Data Format.
		/// </summary>
		FDF,
		/// <summary>
		/// XML Forms Data Format.
		/// </summary>
		XFDF,
		/// <summary>
		/// PDF Format.
		/// </summary>
		Pdf
	}
}
