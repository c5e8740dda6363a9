/*
 * Stores one integer width for each character code and answers glyph-width lookups from that
 * table, beside the shared metrics that the base PdfFontMetrics constructor takes.
 */
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Pcl
{
	/// <summary>
	/// Represents metrics that have a width for each of the 256 character codes.
	/// </summary>
	internal class SimpleFontMetrics : PdfFontMetrics
	{
		#region Internal Fields

		int[] _widths;

		#endregion		

		#region Internal Constructors

        internal SimpleFontMetrics(string name, double ascent, double descent, double leading, double capHeight, double xHeight, double stemV, double stemH, double averageWidth, double maxWidth, double[] boundingBox)
			: base(name, ascent, descent, leading, capHeight, xHeight, stemV, stemH, averageWidth, maxWidth, boundingBox)
		{
			// The table starts as 256 zeros, so a code whose width is never set measures 0.
			_widths = new int[256];
		}

		#endregion

		#region Internal Properties

		internal int[] Widths
		{
			get { return _widths; }
			set { _widths = value; }
		}

		#endregion

		#region Internal Methods

        /// <summary>
        /// Codes outside the current array, whether negative or past its end, give 0 instead of
        /// throwing. Widths can be replaced with an array of any length, so the bound check uses
        /// the current array's length.
        /// </summary>
        internal override int GetGlyphWidth(int code)
        {
            int w = 0;

            if (code >= 0 && code < _widths.Length)
            {
                w = _widths[code];
            }

            return w;
        }

		#endregion
	}
}
