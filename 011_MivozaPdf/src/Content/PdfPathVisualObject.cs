/*
 * Describes a path drawn on a page or used to clip: its ordered segments, fill mode, pen, brush
 * and a clipping flag. ToString and ToPdfOperators walk the segments in order and add CRLF after
 * each one's text. The first method gives a readable listing, and the second gives content-stream
 * operators. Unlike the other visual object types, the constructor here sets no object type.
 */
using System.Text;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfPathVisualObject : PdfVisualObject
	{
		private PdfPathItemCollection valuesList;
		private PdfFillMode valuesFlt;
		private PdfPen valuesPen;
		private PdfBrush valuesBrsh;
		private bool valuesClip;

		internal PdfPathVisualObject()
		{
		}
        
        public PdfPathItemCollection PathItems {
            get {
                return this.valuesList;
            }
            internal set {
                this.valuesList = value;
            }
        }
        public PdfFillMode FillMode {
            get {
                return this.valuesFlt;
            }
            internal set {
                this.valuesFlt = value;
            }
        }
        public PdfPen Pen {
            get {
                return this.valuesPen;
            }
            internal set {
                this.valuesPen = value;
            }
        }
        public PdfBrush Brush {
            get {
                return this.valuesBrsh;
            }
            internal set {
                this.valuesBrsh = value;
            }
        }
        public bool IsClippingPath {
            get {
                return this.valuesClip;
            }
            internal set {
                this.valuesClip = value;
            }
        }

		public override string ToString()
		{
			StringBuilder builder = new StringBuilder();

			// PathItems must be set before either method runs, or the loop throws on null; an
			// empty collection yields an empty string.
			for (int i = 0; i < valuesList.Count; i++)
			{
				builder.Append(valuesList[i].ToString() + "\r\n");
			}

			return builder.ToString();
		}

		internal string ToPdfOperators()
		{
			StringBuilder builder = new StringBuilder();

			for (int i = 0; i < valuesList.Count; i++)
			{
				// Every line ends in CRLF, the last one included; a segment that returns null adds
				// only the line break, since concatenation treats null as empty.
				builder.Append(valuesList[i].ToPdfOperator() + "\r\n");
			}

			return builder.ToString();
		}
	}
}
