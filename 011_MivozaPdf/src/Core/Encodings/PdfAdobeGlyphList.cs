using System.Collections.Generic;
using System.ComponentModel;

namespace Mivoza.Pdf.Core.Encodings
{
    /// <summary>
    /// Represents an Adobe Glyph List. For more info view: https://github.com/adobe-type-tools/agl-aglfn/
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public partial class PdfAdobeGlyphList
    {
        /// <summary>
        /// Static, so one map serves every instance; each key holds one char.
        /// </summary>
        private static Dictionary<string, char> logID;

        /// <summary>
        /// Finds the character of a glyph name ("A", "quoteright"); a "uniXXXX" name gives the code
        /// point it spells.
        /// </summary>
        internal static bool TryGetChar(string glyphName, out char character)
        {
            if (logID.TryGetValue(glyphName, out character))
            {
                return true;
            }

            int code;
            if (glyphName.Length == 7 && glyphName.StartsWith("uni") && int.TryParse(glyphName.Substring(3), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, out code))
            {
                character = (char)code;
                return true;
            }

            return false;
        }
        
    }
}
