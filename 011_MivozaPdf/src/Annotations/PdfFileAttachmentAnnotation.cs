using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Represents a file attachment annotation (/Subtype /FileAttachment): a file embedded at a
    /// point of the page.
    /// </summary>
    public class PdfFileAttachmentAnnotation : PdfMarkupAnnotation
    {
        internal PdfFileAttachmentAnnotation(PdfCosDictionary dictionary) : base(dictionary)
        {
            annotationType = PdfAnnotationType.FileAttachment;
        }

        /// <summary>
        /// Gets or sets the top-left corner of the annotation; its icon keeps its size when moved.
        /// </summary>
        public PdfPoint Location
        {
            get
            {
                PdfVisualRectangle rect = VisualRectangle;
                return rect != null ? new PdfPoint(rect.Left, rect.Top) : null;
            }
            set
            {
                PdfVisualRectangle rect = VisualRectangle;
                VisualRectangle = new PdfVisualRectangle(value.X, value.Y, rect != null ? rect.Width : 20.0, rect != null ? rect.Height : 20.0);
            }
        }
    }
}
