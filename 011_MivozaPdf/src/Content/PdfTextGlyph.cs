using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// One glyph of extracted text: its Unicode text, the character code it was shown with and the
	/// four corners of its box (lower left, lower right, upper right, upper left).
	/// </summary>
	public class PdfTextGlyph
	{
		public PdfTextGlyph()
		{
		}

		/// <summary>
		/// Gets the Unicode text of the glyph.
		/// </summary>
		public string Text { get; internal set; }

		/// <summary>
		/// Gets the corners of the glyph box.
		/// </summary>
		public PdfPoint[] GlyphCorners { get; internal set; }

		/// <summary>
		/// The character code in the content stream.
		/// </summary>
		internal int DisconnectEditor { get; set; }

		/// <summary>
		/// The number of bytes of the character code.
		/// </summary>
		internal int QuoteOptions { get; set; }

		/// <summary>
		/// The advance of the glyph in unscaled text space (font size and character and word
		/// spacing applied, horizontal scaling not), as CleanStore lays it out.
		/// </summary>
		internal double Width { get; set; }
	}
}
