namespace Mivoza.Pdf.Imaging.Png
{
	/// <summary>
	/// Exception thrown when PNG image cannot be decoded because image contains format errors or is not PNG image.
	/// </summary>
	public class PngDecodeException : Core.Exceptions.PdfException
	{
		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		/// <param name="message">Message.</param>
		public PngDecodeException(string message) : base(message)
		{
		}
	}
}
