/*
 * Records a shading painted on a page, pairing the shading's identifier with its PdfShading
 * object. The constructor only sets the type to Shading; both values come later through internal
 * setters.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfShadingVisualObject : PdfVisualObject
	{
		private string valuesList;
		private PdfShading valuesShd;

		internal PdfShadingVisualObject()
		{
			this.type = PdfVisualObjectType.Shading;
		}
        
        public string ShadingID
        {
            get {
                return this.valuesList;
            }
            internal set {
                this.valuesList = value;
            }
        }
        public PdfShading Shading {
            get {
                return this.valuesShd;
            }
            internal set {
                this.valuesShd = value;
            }
        }
	}
}
