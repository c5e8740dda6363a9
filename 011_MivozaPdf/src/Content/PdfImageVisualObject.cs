/*
 * Wraps an image as a visual object of type Image; the image is fixed at construction and exposed
 * without a setter.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfImageVisualObject : PdfVisualObject
	{
		private PdfVisualImage valuesImg;

		internal PdfImageVisualObject(PdfVisualImage img)
		{
			this.valuesImg = img;
			this.type = PdfVisualObjectType.Image;
		}
        
        public PdfVisualImage Image {
            get {
                return this.valuesImg;
            }
        }
	}
}
