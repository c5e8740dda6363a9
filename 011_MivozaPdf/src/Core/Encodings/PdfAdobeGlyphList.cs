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
        
    }
}
