namespace Mivoza.Pdf.Annotations
{
	/// <summary>
	/// Represents an activation state of a PdfRichMediaInstance.
	/// </summary>
	public enum Pdf3DActivationState
	{
		/// <summary>
		/// The view is not active and the annotation’s normal appearance is displayed.
		/// </summary>
		Instantiated,

		/// <summary>
		/// Indicates that the artwork is present and interactive and satisfies the conditions specified by its activation dictionary.
		/// </summary>
		Live
	}
}
