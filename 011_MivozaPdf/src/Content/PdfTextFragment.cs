using System.Collections.Generic;
using System.Text;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// A run of text shown by one text operator with one font: its text, glyphs, font and paint, and
	/// the corners of its box.
	/// </summary>
	public class PdfTextFragment
	{
		private PdfPoint[] fragmentCorners = new PdfPoint[4] { new PdfPoint(), new PdfPoint(), new PdfPoint(), new PdfPoint() };

		public PdfTextFragment()
		{
		}

		/// <summary>
		/// Gets the text of the fragment.
		/// </summary>
		public string Text { get; internal set; }

		/// <summary>
		/// Gets the glyphs of the fragment.
		/// </summary>
		public PdfTextGlyphCollection Glyphs { get; internal set; }

		/// <summary>
		/// Gets the font size in text space.
		/// </summary>
		public double FontSize { get; internal set; }

		/// <summary>
		/// Gets the font size on the page, after the text and current transformation matrices.
		/// </summary>
		public double TransformedFontSize { get; internal set; }

		/// <summary>
		/// Gets the PostScript name of the font.
		/// </summary>
		public string PostScriptFontName { get; internal set; }

		/// <summary>
		/// Gets the brush the text is filled with, or null.
		/// </summary>
		public PdfBrush Brush { get; internal set; }

		/// <summary>
		/// Gets the pen the text is stroked with, or null.
		/// </summary>
		public PdfPen Pen { get; internal set; }

		/// <summary>
		/// Gets the corners of the fragment box (lower left, lower right, upper right, upper left).
		/// </summary>
		public PdfPoint[] FragmentCorners
		{
			get { return this.fragmentCorners; }
		}

		/// <summary>
		/// The font dictionary of the fragment.
		/// </summary>
		internal PdfCosDictionary OrderContext { get; set; }

		/// <summary>
		/// Sets the fragment corners from its first and last glyphs.
		/// </summary>
		internal void CloseDialog()
		{
			if (this.Glyphs != null && this.Glyphs.Count > 0)
			{
				this.fragmentCorners[0] = this.Glyphs[0].GlyphCorners[0];
				this.fragmentCorners[1] = this.Glyphs[this.Glyphs.Count - 1].GlyphCorners[1];
				this.fragmentCorners[2] = this.Glyphs[this.Glyphs.Count - 1].GlyphCorners[2];
				this.fragmentCorners[3] = this.Glyphs[0].GlyphCorners[3];
			}
		}

		/// <summary>
		/// Returns the part of the fragment made of length glyphs from start.
		/// </summary>
		internal PdfTextFragment FormatCondition(int start, int length)
		{
			List<PdfTextGlyph> glyphs = new List<PdfTextGlyph>();
			StringBuilder text = new StringBuilder();
			for (int i = start; i < start + length; i++)
			{
				glyphs.Add(this.Glyphs[i]);
				text.Append(this.Glyphs[i].Text);
			}

			PdfTextFragment part = new PdfTextFragment();
			part.Text = text.ToString();
			part.Glyphs = new PdfTextGlyphCollection(glyphs);
			part.FontSize = this.FontSize;
			part.TransformedFontSize = this.TransformedFontSize;
			part.PostScriptFontName = this.PostScriptFontName;
			part.Brush = this.Brush;
			part.Pen = this.Pen;
			part.OrderContext = this.OrderContext;
			part.CloseDialog();
			return part;
		}
	}
}
