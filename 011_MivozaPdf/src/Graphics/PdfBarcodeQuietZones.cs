namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// A blank area on the left, right, top, and bottom of a barcode. This blank area must be free any markings to ensure proper scanning.
    /// </summary>
    public class PdfBarcodeQuietZones
    {
        /// <summary>
        /// Instantiates a new instance of <see cref="PdfBarcodeQuietZones"/> class.
        /// </summary>
        public PdfBarcodeQuietZones()
        {
        }

        /// <summary>
        /// All four zone sizes default to zero until set.
        /// </summary>
        private double left;
        /// <summary>
        /// Size of the left quiet zone specified in points.
        /// </summary>
        public double Left
        {
            get { return left; }
            set { left = value; }
        }

        /// <summary>
        /// Size of the right quiet zone specified in points.
        /// </summary>
        protected double right;
        public double Right
        {
            get { return right; }
            set { right = value; }
        }

        /// <summary>
        /// Size of the top quiet zone specified in points.
        /// </summary>
        protected double top;
        public double Top
        {
            get { return top; }
            set { top = value; }
        }

        /// <summary>
        /// Size of the bottom quiet zone specified in points.
        /// </summary>
        protected double bottom;
        public double Bottom
        {
            get { return bottom; }
            set { bottom = value; }
        }
    }
}
