using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors that occur while processing a PDF document.
    /// </summary>
    public class PdfException : Exception
    {
        public PdfException(string message)
            : base(message)
        {
        }
    }
}
