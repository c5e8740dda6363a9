using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// Limits text extraction to an area of the page.
	/// </summary>
	public class PdfTextExtractionOptions
	{
		public PdfTextExtractionOptions()
		{
		}

		/// <summary>
		/// Gets or sets the area, in visual coordinates (origin top left), text is extracted from.
		/// </summary>
		public PdfVisualRectangle VisualExtractionBounds { get; set; }

		/// <summary>
		/// Gets or sets whether glyphs partly inside the area are kept.
		/// </summary>
		public bool IncludePartialMatches { get; set; }

		/// <summary>
		/// The area in page coordinates, set from VisualExtractionBounds when extraction starts.
		/// </summary>
		internal PdfStandardRectangle BuildNode { get; set; }
	}
}
