using Mivoza.Pdf.Core.Exceptions;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents the exception that is thrown when a barcode error occurs.
	/// </summary>
	public class PdfBarcodeException : PdfException
	{
		/// <summary>
		/// Instantiates a new instance of <see cref="PdfBarcodeException"/>.
		/// </summary>
		/// <param name="message">The error message that explains the reason for the exception.</param>
		public PdfBarcodeException(string message)
			: base(message)
		{
		} 
	}
}
