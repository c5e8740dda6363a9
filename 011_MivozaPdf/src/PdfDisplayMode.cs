namespace Mivoza.Pdf
{
	/// <summary>
	/// Specifies a specific display mode used by the PDF reader when displaying the document, used in PdfOpenAction;
	/// </summary>
	public enum PdfDisplayMode
	{
		/// <summary>
		/// A value indicating to display document with neither outline or attachments panes visible.
		/// </summary>
		UseNone,

		/// <summary>
		/// A value indicating to display document with outline pane visible.
		/// </summary>
		UseOutlines,

		/// <summary>
		/// A value indicating to display document with pages pane visible.
		/// </summary>
		UseThumbs,

		/// <summary>
		/// A value indicating to enter full-screen mode with no menu bar, window controls or any other distractions visible.
		/// </summary>
		FullScreen,

		/// <summary>
		/// A value indicating to display document with the optional content group panel visible.
		/// </summary>
		UseOC,

		/// <summary>
		/// A value indicating to display attachments panel visible.
		/// </summary>
		UseAttachments
	}
}
