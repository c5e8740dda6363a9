/*
 * Holds four values that outside code can only read: a fill alpha, a stroke alpha, a clipping path
 * and an internal string, DisconnectEditor. Only code in the same assembly can create the object
 * or set these values, and each setter stores what it is given without any range or null check.
 */
namespace Mivoza.Pdf.Content
{
    public class PdfVisualObjectGraphicsState
    {
        private double logID;
        private double childWindow;
        private PdfPathVisualObject optionsMap;
        private string fontInitialized;

        /// <summary>
        /// Until something sets them, both alphas read 0 and ClippingPath and DisconnectEditor read
        /// null.
        /// </summary>
        internal PdfVisualObjectGraphicsState()
        {
        }

        public double FillAlpha
        {
            get
            {
                return this.logID;
            }

            internal set
            {
                this.logID = value;
            }
        }

        public double StrokeAlpha
        {
            get
            {
                return this.childWindow;
            }

            internal set
            {
                this.childWindow = value;
            }
        }

        public PdfPathVisualObject ClippingPath
        {
            get
            {
                return this.optionsMap;
            }

            internal set
            {
                this.optionsMap = value;
            }
        }

        internal string DisconnectEditor
        {
            get
            {
                return this.fontInitialized;
            }

            set
            {
                this.fontInitialized = value;
            }
        }
    }
}
