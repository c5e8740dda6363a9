/*
 * Holds what is known about a form XObject placed on a page: its identifier, its size, the corner
 * points it covers, an optional transparency group and the visual objects found inside it. Every
 * property has a public getter and an internal setter, so code inside the assembly fills the
 * values in and outside callers only read them. The constructor sets nothing but the object's type
 * to FormXObject, so every other value stays null or zero until assigned.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfFormXObjectVisualObject : PdfVisualObject
	{
		private string valuesList;
		private PdfPoint[] valuesLen;
		private double valuesWidth;
		private double valuesHeight;
		private PdfGroupXObject valuesGrp;
		private PdfVisualObjectCollection valuesLst;

		internal PdfFormXObjectVisualObject()
		{
			this.type = PdfVisualObjectType.FormXObject;
		}

		public string FormXObjectID
		{
            get
            {
                return this.valuesList;
            }
            
            internal set
            {
				this.valuesList = value;
			}
		}
        
        public double Width {
            get {
                return this.valuesWidth;
            }
            internal set {
                this.valuesWidth = value;
            }
        }
        public double Height {
            get {
                return this.valuesHeight;
            }
            internal set {
                this.valuesHeight = value;
            }
        }
        /// <summary>
        /// The collection holds PdfVisualObject items, and this class is one of them, so a form
        /// XObject's contents can contain further form XObjects, each with its own VisualObjects.
        /// </summary>
        public PdfVisualObjectCollection VisualObjects {
            get {
                return this.valuesLst;
            }
            internal set {
                this.valuesLst = value;
            }
        }
        public PdfPoint[] FormXObjectCorners {
            get {
                return this.valuesLen;
            }
            internal set {
                this.valuesLen = value;
            }
        }
        public PdfGroupXObject TransparencyGroup {
            get {
                return this.valuesGrp;
            }
            internal set {
                this.valuesGrp = value;
            }
        }
	}
}
