using System.Collections.Generic;

namespace Mivoza.Pdf.Standards
{
    /// <summary>
    /// Represents one or many errors that occur during processing document as PDF/A.
    /// </summary>
    public class PdfAAggregateException : PdfAException
    {
        private PdfAExceptionCollection innerExceptions;

        /// <summary>
        /// Only this library creates aggregates; the list is wrapped read-only, so callers cannot
        /// change it.
        /// </summary>
        internal PdfAAggregateException(PdfAError errorCode, string message, List<PdfAException> innerExceptions)
            : base(errorCode, message)
        {
            this.innerExceptions = new PdfAExceptionCollection(innerExceptions);
        }

        /// <summary>
        /// Gets inner exceptions.
        /// </summary>
        public PdfAExceptionCollection InnerExceptions
        {
            get
            {
                return innerExceptions;
            }
        }
    }
}
