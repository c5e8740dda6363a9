namespace Mivoza.Pdf.Annotations
{
	/// <summary>
	/// The animation style.
	/// </summary>
	public enum Pdf3DAnimationStyle
	{
		/// <summary>
		/// This value signifies that no animation should occur.
		/// </summary>
		None,

		/// <summary>
		/// Animate the asset in a straight line, from frame zero to the final frame.
		/// </summary>
		Linear,

		/// <summary>
		/// Animate the asset through a straight line from frame zero to the final 
		/// frame and then back again.
		/// </summary>
		Oscillating
	}
}
