/*
 * Gives per-glyph widths for a font whose characters differ in width: GetGlyphWidth looks the code
 * up in the Widths map and falls back to DefaultWidth when the code is not listed.
 */
using System.Collections.Generic;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Pcl
{
	/// <summary>
	/// Represents fonts's metrics that have different width for each character.
	/// </summary>	
	internal class CidFontMetrics : PdfFontMetrics
	{
		#region Internal Fields

		private Dictionary<int, double> _widths;

		private double _defaultWidth;

		#endregion		

		#region Internal Constructors

		internal CidFontMetrics(string name, double ascent, double descent, double leading, double capHeight, double xHeight, double stemV, double stemH, double averageWidth, double maxWidth, double[] boundingBox)
			: base(name, ascent, descent, leading, capHeight, xHeight, stemV, stemH, averageWidth, maxWidth, boundingBox)
		{
			// Creating the map here lets GetGlyphWidth run before any widths are assigned.
			if (_widths == null)
			{
				_widths = new Dictionary<int, double>();
			}
		}

		#endregion

		#region Internal Properties

		internal Dictionary<int, double> Widths
		{
			get { return _widths; }
			set { _widths = value; }
		}

		internal double DefaultWidth
		{
			get { return _defaultWidth; }
			set { _defaultWidth = value; }
		}

		#endregion

		#region Internal Methods

		internal override int GetGlyphWidth(int unicodePosition)
		{
			double w = 0;

			if (!_widths.TryGetValue(unicodePosition, out w))
			{
				w = _defaultWidth;
			}

			// The cast truncates toward zero, so a width of 612.7 gives 612.
			return (int)w;
		}

		#endregion
	}
}
