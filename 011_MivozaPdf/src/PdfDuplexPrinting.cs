namespace Mivoza.Pdf
{
	/// <summary>
	/// Specifies the paper handling option to use when printing the file from print dialog.
	/// </summary>
	public enum PdfDuplexPrinting
	{
		/// <summary>
		/// No value specified.
		/// </summary>
		None,
		/// <summary>
		/// Print single-sided.
		/// </summary>
		Simplex,
		/// <summary>
		/// Duplex and flip on the short edge of the sheet.
		/// </summary>
		DuplexFlipShortEdge,
		/// <summary>
		/// Duplex and flip on the long edge of the sheet.
		/// </summary>
		DuplexFlipLongEdge
	}
}
