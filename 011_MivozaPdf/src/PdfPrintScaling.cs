namespace Mivoza.Pdf
{
    /// <summary>
    /// Specifies type of scaling that should be used to fit the pages to the printer, used by default in PdfOpenAction.
    /// </summary>
    public enum PdfPrintScaling
	{
		/// <summary>
		/// No scaling will use for printing.
		/// </summary>
		None,
		/// <summary>
		/// Default scaling value will be used while printing (since Acrobat 6.0).
		/// </summary>
		AppDefault
	}
}
