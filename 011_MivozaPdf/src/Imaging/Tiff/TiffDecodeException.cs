namespace Mivoza.Pdf.Imaging.Tiff
{
	/// <summary>
	/// Exception thrown when TIFF image cannot be decoded because image contains format errors or is not TIFF image.
	/// </summary>
	public class TiffDecodeException : Core.Exceptions.PdfException
	{
		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		/// <param name="message">Message.</param>
		public TiffDecodeException(string message) : base(message)
		{
		}
	}
}
