using System;
using System.Linq;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Provides access to line drawing methods on Pdf page content.
    /// </summary>
    public class PdfPen
    {
        /// <summary>
        /// Protected so that PdfPatternPen can store a pattern color, which this class's Color
        /// setter refuses.
        /// </summary>
        protected PdfColor color;

        /// <summary>
        /// Initializes a new instance of PdfPen class with pen color and width specified.
        /// </summary>
        /// <param name="color">Color of this pen.</param>
        /// <param name="width">Width of this pen.</param>
        public PdfPen(PdfColor color, double width)
        {
            // Goes through the virtual Color setter, so a subclass's checks also run during
            // construction.
            this.Color = color;
            this.Width = width;

            this.LineJoin = PdfLineJoin.Miter;
            this.LineCap = PdfLineCap.Flat;

            this.DashOffset = 0;
            // The null dash pattern means a solid line and, through the setter, also resets
            // DashOffset to 0.
            this.DashPattern = null;
        }

        /// <summary>
        /// Initilaizes a new instance of PdfPen class.
        /// </summary>
        public PdfPen()
            : this(new PdfRgbColor(), 1)
        {
        }

        /// <summary>
        /// Initializes a new instance of the PdfPen class and applies all settings of specified pen.
        /// </summary>
        /// <param name="pen">The pen from which settings are applied.</param>
        public PdfPen(PdfPen pen)
        {
            if (pen == null)
            {
                throw new ArgumentNullException("pen");
            }
            // Pattern pens are refused because this constructor would copy a pattern color into a
            // plain pen.
            if (pen is PdfPatternPen)
            {
                throw new ArgumentException("A pen cannot created from a pattern pen.");
            }
            if (pen.Color != null)
            {
                // Color and dash array are copied so later changes to the source pen do not affect
                // this one. A null color stays null.
                this.color = pen.Color.Copy();
            }
            this.width = pen.Width;
            this.lineJoin = pen.LineJoin;
            this.lineCap = pen.LineCap;
            if (pen.DashPattern != null)
            {
                this.dashPattern = (double[])pen.DashPattern.Clone();
            }
            this.dashOffset = pen.DashOffset;
        }

        /// <summary>
        /// Gets or set color of the pen.
        /// </summary>
        public virtual PdfColor Color
        {
            get
            {
                return color;
            }
            set
            {
                // Null is accepted here; only pattern colors are refused.
                var pc = value as PdfPatternColor;
                if (pc != null)
                {
                    throw new ArgumentException("A pattern color can be used only with a pattern pen.");
                }
                color = value;
            }
        }

        double width;
        /// <summary>
        /// Gets or sets width of the pen.
        /// </summary>
        public double Width
        {
            get
            {
                return width;
            }
            set
            {
                width = value;
            }
        }


        PdfLineJoin lineJoin;
        /// <summary>
        /// Gets or sets line join style of the pen.
        /// </summary>
        public PdfLineJoin LineJoin
        {
            get
            {
                return lineJoin;
            }
            set
            {
                lineJoin = value;
            }
        }


        PdfLineCap lineCap;
        /// <summary>
        /// Gets or sets line cap style of the pen.
        /// </summary>
        public PdfLineCap LineCap
        {
            get
            {
                return lineCap;
            }
            set
            {
                lineCap = value;
            }
        }


        double dashOffset;
        /// <summary>
        /// Gets or sets offset of the line dashing pattern.
        /// </summary>
        public double DashOffset
        {
            get
            {
                return dashOffset;
            }
            set
            {
                dashOffset = value;
            }
        }


        double[] dashPattern;
        /// <summary>
        /// Gets or sets pattern of the line dashing, when set to null, lines are stroked with continous lined.
        /// </summary>
        public double[] DashPattern
        {
            get
            {
                return dashPattern;
            }
            set
            {
                dashPattern = value;
                // The offset means nothing without a pattern, so clearing the pattern also clears
                // the offset.
                if (dashPattern == null)
                {
                    dashOffset = 0;
                }
            }
        }
    }
}
