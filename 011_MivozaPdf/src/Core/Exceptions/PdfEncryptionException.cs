using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors in the encryption dictionary of a PDF file.
    /// </summary>
    public class PdfEncryptionException : PdfSecurityException
    {
        public PdfEncryptionException(string message)
            : base(message)
        {
        }
    }
}
