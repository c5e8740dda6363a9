/*
 * Holds the look and position that WriteBatesNumber uses for Bates text: a font and brush for the
 * string appearance, and a location and two alignments for its layout.
 */
using System;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Content
{
    public class PdfBatesNumberAppearance
    {
        private PdfFont _font;
        private PdfBrush _brush;
        private PdfPoint _location;
        private PdfStringHorizontalAlign _horizontalAlign;
        private PdfStringVerticalAlign _verticalAlign;

        /// <summary>
        /// The defaults are 8-point Helvetica, a brush made from a default PdfRgbColor and the
        /// point (0, 0). Both alignments keep their enum's default value.
        /// </summary>
        public PdfBatesNumberAppearance()
        {
            _font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 8);
            _brush = new PdfBrush(new PdfRgbColor());
            _location = new PdfPoint(0, 0);
        }

        public PdfFont Font
        {
            get
            {
                return _font;
            }
            set
            {
                // Font, Brush and Location reject null with ArgumentNullException, so
                // WriteBatesNumber can read them without checks, while the alignments accept any
                // value.
                if (value == null)
                {
                    throw new ArgumentNullException("Font");
                }
                _font = value;
            }
        }

        public PdfBrush Brush
        {
            get
            {
                return _brush;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Brush");
                }
                _brush = value;
            }
        }

        public PdfPoint Location
        {
            get
            {
                return _location;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Location");
                }
                _location = value;
            }
        }

        public PdfStringHorizontalAlign HorizontalAlign
        {
            get
            {
                return _horizontalAlign;
            }
            set
            {
                _horizontalAlign = value;
            }
        }

        public PdfStringVerticalAlign VerticalAlign
        {
            get
            {
                return _verticalAlign;
            }
            set
            {
                _verticalAlign = value;
            }
        }
    }
}
