#region

using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

#endregion

namespace Mivoza.Pdf.Forms
{
    /// <summary>
    /// Represents interactive form widget which is a visual representation of <see cref="PdfField"/> containing single <see cref="PdfRadioButtonField"/> as value.
    /// </summary>
    public class PdfRadioButtonWidget : PdfCheckWidget
    {
        /// <summary>
        /// Creates instance of the <see cref="PdfRadioButtonWidget"/> object.
        /// </summary>
        public PdfRadioButtonWidget()
        {
            CosDict[PdfNames.Type] = PdfNames.Annot;
            CosDict[PdfNames.Subtype] = PdfNames.Widget;
            CosDict[PdfNames.H] = PdfNames.I;
            // The widget starts in the Off state, so a new button is unchecked.
            CosDict[PdfNames.AS] = PdfNames.Off;
            CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            CosDict[PdfNames.F] = new PdfCosNumber(4); /* print flag */
            // The normal appearance dictionary holds a Yes entry that is null until an appearance
            // is drawn.
            var apd = new PdfCosDictionary();
            apd[PdfNames.Yes] = PdfCosNull.Null;
            var ap = new PdfCosDictionary();
            ap[PdfNames.N] = apd;

            CosDict[PdfNames.AP] = ap;

            // ZapfDingbats at size 1 is the default glyph font for the check mark.
            Font = new PdfStandardFont(PdfStandardFontFace.ZapfDingbats, 1);
            TextColor = new PdfRgbColor(0, 0, 0);

            CheckedStateNormalAppearance = new PdfAnnotationAppearance(1, 1);
            UncheckedStateNormalAppearance = new PdfAnnotationAppearance(1, 1);
        }

        internal PdfRadioButtonWidget(PdfCosDictionary dic) : base(dic)
        {
            // nothing
        }

        internal override void CloseNode(PdfAnnotationAppearance normal)
        {
            // With no background colour, nothing is filled and the appearance stays transparent.
            PdfColor bgColor = BackgroundColor;
            if (bgColor != null)
            {
                var bgBrush = new PdfBrush(bgColor);
                // The fill covers the whole appearance box, from (0,0) to its full width and
                // height.
                if (CheckStyle == PdfCheckStyle.Circle)
                    normal.Graphics.DrawEllipse(bgBrush, 0, 0, normal.Width, normal.Height);
                else
                    normal.Graphics.DrawRectangle(bgBrush, 0, 0, normal.Width, normal.Height);
            }
        }


        internal override double[] ResolveAssembly(PdfAnnotationAppearance normal, bool alert)
        {
            PdfColor borderColor = BorderColor;
            double borderWidth = BorderWidth;

            // A colour with zero width still gets a 1-unit border, and a width with no colour is
            // drawn in black, so only "no width and no colour" skips the border.
            if (borderWidth == 0 && borderColor != null)
                borderWidth = 1;
            if (borderWidth != 0 && borderColor == null)
                borderColor = new PdfRgbColor(0, 0, 0);

            double borderLeftWidth = 0, borderTopWidth = 0, borderRightWidth = 0, borderBottomWidth = 0;

            if (borderColor != null)
            {
                var borderPen = new PdfPen(borderColor, borderWidth);
                // The stroke is centred on its path, so the path is inset by half the pen width to
                // keep the whole line inside the box. For example, width 2 on a 20×20 box draws at
                // (1,1) with size 18×18.
                if (CheckStyle == PdfCheckStyle.Circle)
                    normal.Graphics.DrawEllipse(borderPen, borderWidth/2, borderWidth/2, normal.Width - borderWidth,
                        normal.Height - borderWidth);
                else
                    normal.Graphics.DrawRectangle(borderPen, borderWidth/2, borderWidth/2, normal.Width - borderWidth,
                        normal.Height - borderWidth);
                borderLeftWidth = borderTopWidth = borderRightWidth = borderBottomWidth = borderWidth;
            }
            // The widths are returned in the order left, top, right, bottom. They are all the
            // border width, or all zero when no border was drawn.
            return new[]
            {
                borderLeftWidth, borderTopWidth, borderRightWidth, borderBottomWidth
            };
        }
    }
}
