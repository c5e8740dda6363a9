namespace Mivoza.Pdf.Annotations
{
	/// <summary>
	/// The mode to use to deactivate the view.
	/// </summary>
	public enum Pdf3DDeactivationMode
	{
		/// <summary>
		/// View is deactivated when the page containing the annotation closes.
		/// </summary>
		PageClose,
	
		/// <summary>
		/// View is deactivated when the page containing the annotation becomes invisible.
		/// </summary>
		PageInvisible,
		
		/// <summary>
		/// View is deactivated when the user clicks the annotation’s deactivation icon.
		/// </summary>
		ExplicitDeactivation
	}
}
