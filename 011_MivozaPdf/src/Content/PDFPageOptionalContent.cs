using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Content
{
    /// <summary>
    /// Represents Optional Content that is associated with PdfPage. 
    /// PdfPageOptionalContent derives from PdfPageContent.
    /// </summary>
    public class PdfPageOptionalContent : PdfPageContent
    {
        /// <summary>
        /// Built the same way as a page content wrapper. Callers pass in a page dictionary
        /// synthesized from the layer's content.
        /// </summary>
        internal PdfPageOptionalContent(PdfCosDictionary pageDictionary)
            : base(pageDictionary)
        {
        }
    }
}
