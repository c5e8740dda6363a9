namespace Mivoza.Pdf
{
	/// <summary>
	/// Specifies page label number styles.
	/// </summary>
	public enum PdfPageLabelNumberStyle
	{
		/// <summary>
		/// Upper-case roman numbering (I, II, etc.)
		/// </summary>
		UppercaseRoman,
		/// <summary>
		/// Lower-case roman numbering (i, ii, etc.)
		/// </summary>
		LowercaseRoman,
		/// <summary>
		/// Upper-case alphabetic labeling (A to Z for the first 26 pages, AA to ZZ for the next 26, AAA to ZZZ for the next 26, etc.)
		/// </summary>
		UppercaseLetter,
		/// <summary>
		/// Lower-case alphabetic labeling (a to z for the first 26 pages, aa to zz for the next 26, aaa to zzz for the next 26, etc.)
		/// </summary>
		LowercaseLetter,
		/// <summary>
		/// Decimal arabic numbering (1 to 9, then 10, 11, and so on.
		/// </summary>
		Arabic,
		/// <summary>
		/// No page number label.
		/// </summary>
		None
	}
}
