using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors in a page content stream.
    /// </summary>
    public class PdfInvalidPageContentException : PdfException
    {
        public PdfInvalidPageContentException(string message)
            : base(message)
        {
        }
    }
}
