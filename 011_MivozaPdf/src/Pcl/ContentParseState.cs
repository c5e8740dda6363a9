using System.Collections.Generic;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Encodings;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Content;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Shared parse state: the current resource dictionary plus per-font decoder and metrics
    /// caches. Nested form parsers use the same instance.
    /// </summary>
    internal class ContentParseState
    {
        private PdfCosDictionary resources;
        private Dictionary<PdfCosDictionary, FontTextDecoder> fontDecoders;
        private Dictionary<PdfCosDictionary, PdfFontMetrics> fontMetrics;
        private PdfEncodingCollection encodings;
        private PdfTextExtractionOptions extractionOptions;

        internal ContentParseState(PdfCosDictionary resources)
        {
            this.resources = resources;
            this.fontDecoders = new Dictionary<PdfCosDictionary, FontTextDecoder>();
            this.fontMetrics = new Dictionary<PdfCosDictionary, PdfFontMetrics>();
        }

        /// <summary>
        /// Swapped to a form's own dictionary while that form is parsed, then set back to the outer
        /// dictionary.
        /// </summary>
        internal PdfCosDictionary OrderContext
        {
            get
            {
                return this.resources;
            }

            set
            {
                this.resources = value;
            }
        }

        internal Dictionary<PdfCosDictionary, FontTextDecoder> FormatCondition
        {
            get { return this.fontDecoders; }
        }

        internal Dictionary<PdfCosDictionary, PdfFontMetrics> CloseDialog
        {
            get { return this.fontMetrics; }
        }

        internal PdfEncodingCollection SelectProcess
        {
            get
            {
                return this.encodings;
            }

            set
            {
                this.encodings = value;
            }
        }

        /// <summary>
        /// Options for limiting extracted text to an area. When null, no area filtering takes
        /// place.
        /// </summary>
        internal PdfTextExtractionOptions DeployLine
        {
            get
            {
                return this.extractionOptions;
            }

            set
            {
                this.extractionOptions = value;
            }
        }
    }
}
