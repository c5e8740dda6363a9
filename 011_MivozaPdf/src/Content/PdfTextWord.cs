using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Content
{
	/// <summary>
	/// A word of a page: its text and the fragment parts it is made of.
	/// </summary>
	public class PdfTextWord
	{
		internal PdfTextWord(string text)
		{
			this.Text = text;
		}

		public string Text { get; private set; }

		public PdfTextFragmentCollection TextFragments { get; internal set; }

		/// <summary>
		/// Gets the corners of the word box, from the first and last fragment parts.
		/// </summary>
		public PdfPoint[] WordCorners
		{
			get
			{
				PdfTextFragment first = this.TextFragments[0];
				PdfTextFragment last = this.TextFragments[this.TextFragments.Count - 1];
				return new PdfPoint[] { first.FragmentCorners[0], last.FragmentCorners[1], last.FragmentCorners[2], first.FragmentCorners[3] };
			}
		}
	}
}
