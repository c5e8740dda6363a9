namespace Mivoza.Pdf.Annotations
{
	/// <summary>
	/// Specifies a specific activation way for this PdfRichMediaInstance.
	/// </summary>
	public enum Pdf3DActivationMode
	{
		/// <summary>
		/// The view is instantiated when the page containing the annotation is opened.
		/// </summary>
		PageOpen,

		/// <summary>
		/// The view is instantiated when the page containing the annotation becomes visible.
		/// </summary>
		PageVisible,
		
		/// <summary>
		/// The view is instantiated when the user clicks the annotation’s activation icon.
		/// </summary>
		ExplicitActivation
	}
}
