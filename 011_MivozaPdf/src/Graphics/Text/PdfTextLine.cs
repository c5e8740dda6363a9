namespace Mivoza.Pdf.Graphics.Text
{
	/// <summary>
	/// PDF text line.
	/// </summary>
	public class PdfTextLine
	{
		private string s;
		private PdfVisualRectangle rectangle;

		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		/// <param name="s">Line text.</param>
		/// <param name="rectangle">Line rectangle.</param>
		internal PdfTextLine(string s, PdfVisualRectangle rectangle)
		{
			this.s = s;
			this.rectangle = rectangle;
		}

		/// <summary>
		/// Text of line.
		/// </summary>
		public string Text
		{
			get
			{
				return s;
			}

			internal set
			{
				s = value;
			}
		}

		/// <summary>
		/// Rectangle that is occupied by line.
		/// </summary>
		public PdfVisualRectangle Rectangle
		{
			get
			{
				return rectangle;
			}

			internal set
			{
				rectangle = value;
			}
		}
	}
}
