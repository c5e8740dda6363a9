using System.Collections.Generic;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Redaction;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Content scope that carries the redaction areas and, at the same index, which content types
    /// each area removes.
    /// </summary>
    internal class RedactionScope : ContentParseState
    {
        private List<PdfStandardRectangle> m_redactAreas;
        private List<PdfContentRedactType> m_redactTypes;

        internal RedactionScope(PdfCosDictionary contentDictionary) : base(contentDictionary)
        {
            m_redactAreas = new List<PdfStandardRectangle>();
            SelectProcess = new PdfEncodingCollection();
            m_redactTypes = new List<PdfContentRedactType>();
        }

        /// <summary>
        /// Parallel to DisableView; entry i in both describes the same area, so they must be
        /// appended together.
        /// </summary>
        internal List<PdfStandardRectangle> ClearPartition
        {
            get { return m_redactAreas; }
        }

        internal List<PdfContentRedactType> DisableView
        {
            get { return m_redactTypes; }
        }
    }
}
