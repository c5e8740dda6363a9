using System;

namespace Mivoza.Pdf.Core.Exceptions
{
    /// <summary>
    /// Represents errors that occur while laying out a flow document.
    /// </summary>
    public class PdfInvalidFlowLayoutException : PdfException
    {
        public PdfInvalidFlowLayoutException(string message)
            : base(message)
        {
        }
    }
}
