using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors caused by invalid data in a PDF file.
    /// </summary>
    public class PdfInvalidDataException : PdfException
    {
        public PdfInvalidDataException(string message)
            : base(message)
        {
        }
    }
}
