using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Content
{
    /// <summary>
    /// Base of the objects found on a page by content extraction: its type, the transformation
    /// matrix in force when it was drawn and its graphics state.
    /// </summary>
    public abstract class PdfVisualObject
    {
        internal PdfVisualObjectType type;

        public PdfVisualObjectType Type
        {
            get { return this.type; }
        }

        public PdfMatrix CTM { get; internal set; }

        public PdfVisualObjectGraphicsState GraphicsState { get; internal set; }
    }
}
