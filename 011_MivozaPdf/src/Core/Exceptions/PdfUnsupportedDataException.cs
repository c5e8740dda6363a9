using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors caused by data the library does not support.
    /// </summary>
    public class PdfUnsupportedDataException : PdfException
    {
        public PdfUnsupportedDataException(string message)
            : base(message)
        {
        }
    }
}
