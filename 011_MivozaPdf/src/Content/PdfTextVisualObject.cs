/*
 * Holds a piece of text from a page together with the text state in force when it was shown. That
 * state covers the rendering mode, spacing and scaling values, leading, rise and text matrix. The
 * text fragment is fixed at construction. The state values have public getters with internal
 * setters. The raw content, font details and resources dictionary are internal only, so outside
 * callers never see them. ToString just returns the fragment's own text form.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;


namespace Mivoza.Pdf.Content
{
	public class PdfTextVisualObject : PdfVisualObject
	{
		private PdfTextFragment valuesFrg;
        private PdfTextRenderingMode valuesRenderingMode;
        /// <summary>
        /// The spacing, scaling, leading and rise fields start at 0 until assigned through their
        /// internal setters.
        /// </summary>
        private double valuesCs;
        private double valuesWs;
        private double valuesHs;
        private double valuesTl;
        private double valuesTr;
        /// <summary>
        /// The text matrix keeps its type's default until the assembly sets it.
        /// </summary>
        private PdfMatrix valuesTm;
        private string valuesClone;
        private PdfCosDictionary valuesResDict;

		internal PdfTextVisualObject(PdfTextFragment frag)
		{
			this.valuesFrg = frag;
			this.type = PdfVisualObjectType.Text;
		}
        
        public PdfTextFragment TextFragment {
            get {
                return this.valuesFrg;
            }
        }
        public PdfTextRenderingMode RenderingMode {
            get {
                return this.valuesRenderingMode;
            }
            internal set {
                this.valuesRenderingMode = value;
            }
        }
        public double CharacterSpacing {
            get {
                return this.valuesCs;
            }
            internal set {
                this.valuesCs = value;
            }
        }
        public double WordSpacing {
            get {
                return this.valuesWs;
            }
            internal set {
                this.valuesWs = value;
            }
        }
        public double HorizontalScaling {
            get {
                return this.valuesHs;
            }
            internal set {
                this.valuesHs = value;
            }
        }
        public double TextLeading {
            get {
                return this.valuesTl;
            }
            internal set {
                this.valuesTl = value;
            }
        }
        public double TextRise {
            get {
                return this.valuesTr;
            }
            internal set {
                this.valuesTr = value;
            }
        }
        public PdfMatrix TextMatrix {
            get {
                return this.valuesTm;
            }
            internal set {
                this.valuesTm = value;
            }
        }
        /// <summary>
        /// Unlike the public properties, this can be both read and written only inside the
        /// assembly.
        /// </summary>
        internal string RawContent {
            get {
                return this.valuesClone;
            }
            set {
                this.valuesClone = value;
            }
        }
        /// <summary>
        /// The font dictionary the text is shown with.
        /// </summary>
        internal PdfCosDictionary AttachPane { get; set; }

        /// <summary>
        /// The resource name the font is selected by in the content stream.
        /// </summary>
        internal string CloneXmlFile { get; set; }

        /// <summary>
        /// Keeps the resources dictionary alongside the text, for assembly code that needs it
        /// later.
        /// </summary>
        internal PdfCosDictionary Resources
        {
            get {
                return this.valuesResDict;
            }
            set {
                this.valuesResDict = value;
            }
        }

		/// <summary>
		/// A missing fragment gives an empty string instead of throwing NullReferenceException.
		/// </summary>
		public override string ToString()
		{
			if (valuesFrg == null)
            {
                return "";
            }

			return valuesFrg.ToString();
		}
	}
}
