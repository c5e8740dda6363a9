using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Provides access to Pdf.DrawString methods parameter options for Pdf string layout.
    /// </summary>
    public class PdfStringLayoutOptions
    {
        /// <summary>
        /// Initializes a new instance of the PdfStringAppearOptions class.
        /// </summary>
        public PdfStringLayoutOptions()
        {
            // Defaults give top-left alignment at the origin; width and height of zero mean no
            // right or bottom boundary.
            horizontalAlign = PdfStringHorizontalAlign.Left;
            verticalAlign = PdfStringVerticalAlign.Top;
            x = 0;
            y = 0;
            width = 0;
            height = 0;
            rotation = 0;
            forceWordsWrap = false;
        }

        /// <summary>
        /// Initializes a new instance of the PdfStringAppearOptions class with the parameters from an existing PdfStringAppearOptions class.
        /// </summary>
        /// <param name="source">Source PdfStringAppearOptions to get values from.</param>
        public PdfStringLayoutOptions(PdfStringLayoutOptions source)
        {
            // A null source throws NullReferenceException.
            horizontalAlign = source.HorizontalAlign;
            verticalAlign = source.VerticalAlign;
            x = source.X;
            y = source.Y;
            width = source.Width;
            height = source.Height;
            rotation = source.Rotation;
            forceWordsWrap = source.ForceLongWordsWrap;
            lineSpacingAdjustment = source.LineSpacingAdjustment;
        }

        PdfStringHorizontalAlign horizontalAlign;

        /// <summary>
        /// Gets or sets horizontal align.
        /// </summary>
        public PdfStringHorizontalAlign HorizontalAlign
        {
            get { return horizontalAlign; }
            set { horizontalAlign = value; }
        }

        PdfStringVerticalAlign verticalAlign;

        /// <summary>
        /// Gets or sets vertical align.
        /// </summary>
        public PdfStringVerticalAlign VerticalAlign
        {
            get { return verticalAlign; }
            set { verticalAlign = value; }
        }

        double x;

        /// <summary>
        /// Gets or sets left boundary.
        /// </summary>
        public double X
        {
            get { return x; }
            set { x = value; }
        }

        double y;

        /// <summary>
        /// Gets or sets top boundary.
        /// </summary>
        public double Y
        {
            get { return y; }
            set { y = value; }
        }

        double width;

        /// <summary>
        /// Gets or sets width, if Width is 0, then right boundary is ignored.
        /// </summary>
        public double Width
        {
            get { return width; }
            set { width = value; }
        }

        double height;

        /// <summary>
        /// Gets or sets height, if Height is 0, then bottom boundary is ignored.
        /// </summary>
        public double Height
        {
            get { return height; }
            set { height = value; }
        }

        double rotation;

        /// <summary>
        /// Gets or sets rotation.
        /// </summary>
        public double Rotation
        {
            get { return rotation; }
            set { rotation = value; }
        }

        /// <summary>
        /// Not set by the default constructor, so it starts at 0 there.
        /// </summary>
        double lineSpacingAdjustment;

        /// <summary>
        /// Gets or sets line spacing adjustment.
        /// </summary>
        public double LineSpacingAdjustment
        {
            get { return lineSpacingAdjustment; }
            set { lineSpacingAdjustment = value; }
        }

        bool forceWordsWrap;

        /// <summary>
        /// Gets or sets force long words wrapping.
        /// </summary>
        public bool ForceLongWordsWrap
        {
            get { return forceWordsWrap; }
            set { forceWordsWrap = value; }
        }
    }
}
