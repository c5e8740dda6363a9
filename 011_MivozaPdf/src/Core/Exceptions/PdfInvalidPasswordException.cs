using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents the error raised when the password given for an encrypted PDF file is not valid.
    /// </summary>
    public class PdfInvalidPasswordException : PdfSecurityException
    {
        public PdfInvalidPasswordException(string message)
            : base(message)
        {
        }
    }
}
