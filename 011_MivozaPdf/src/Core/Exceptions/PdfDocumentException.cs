using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors in the structure of a PDF document.
    /// </summary>
    public class PdfDocumentException : PdfException
    {
        public PdfDocumentException(string message)
            : base(message)
        {
        }
    }
}
