using Mivoza.Pdf.Core.Exceptions;

namespace Mivoza.Pdf.Standards
{
    /// <summary>
    /// Represents errors that occur during processing document as PDF/A.
    /// </summary>
    public class PdfAException : PdfException
    {
        /// <summary>
        /// The code is fixed when the exception is built and can only be read afterwards.
        /// </summary>
        private PdfAError errorCode;

        /// <summary>
        /// Initializes a new instance with specified error code and message.
        /// </summary>
        /// <param name="errorCode">Error code.</param>
        /// <param name="message">The message that describes the error.</param>
        public PdfAException(PdfAError errorCode, string message)
            : base(message)
        {
            this.errorCode = errorCode;
        }

        /// <summary>
        /// Gets error code.
        /// </summary>
        public PdfAError ErrorCode
        {
            get
            {
                return errorCode;
            }
        }
    }
}
