/*
 * Exposes a list of PDF/A exceptions as a read-only collection that wraps the given list.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.Standards
{
    /// <summary>
    /// Represents PDF/A errors collection.
    /// </summary>
    public class PdfAExceptionCollection : ReadOnlyCollection<PdfAException>
    {
        internal PdfAExceptionCollection(List<PdfAException> exceptionList)
            : base(exceptionList)
        {

        }
    }
}
