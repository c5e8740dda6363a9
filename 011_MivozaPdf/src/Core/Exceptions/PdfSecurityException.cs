using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors of PDF security handling.
    /// </summary>
    public class PdfSecurityException : PdfException
    {
        public PdfSecurityException(string message)
            : base(message)
        {
        }
    }
}
