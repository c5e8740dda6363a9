/*
 * Builds the visible appearance of a signature widget from the signature attached to its field. It
 * lists the signer's contact, the reason, the location and the signing date, each on its own line,
 * in 10-point Helvetica. The text form is drawn into a 100×100 form, which is then scaled to the
 * widget's size.
 */
#region

using System;
using System.Globalization;
using System.Linq;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Pcl;

#endregion

namespace Mivoza.Pdf.Forms
{
    /// <summary>
    /// Represents interactive form widget which is a visual representation of <see cref="PdfField"/> containing single <see cref="PdfSignatureField"/> as value.
    /// </summary>
    public class PdfSignatureWidget : PdfFieldWidget
    {
        /// <summary>
        /// Creates instance of the <see cref="PdfSignatureWidget"/> object.
        /// </summary>
        public PdfSignatureWidget()
        {
            // nothing
        }

        internal PdfSignatureWidget(PdfCosDictionary dictionary) : base(dictionary)
        {
            // nothing
        }

        internal PdfSignatureField SignatureField
        {
            get { return Field as PdfSignatureField; }
        }

        /// <summary>
        /// Sets Normal Appearance of widget.
        /// </summary>
        internal override void CreateAppearance()
        {
            // Without a signature, the existing appearance is left untouched.
            if (SignatureField.Signature == null)
                return;
            var rect = Rectangle;
            int rotation = Rotation;
            double width = rect.Width, height = rect.Height;
            // For quarter-turn rotations, width and height are swapped. For example, a 200×50
            // rectangle rotated 90 gets a 50×200 appearance.
            switch (rotation)
            {
                case 90:
                case 270:
                case -90:
                case -270:
                    double temp = width;
                    width = height;
                    height = temp;
                    break;
            }
            NormalAppearance = new PdfAnnotationAppearance(width, height);
            PdfCosArray matrix = CreateMatrix();
            appearance.ContentStreamContainer[PdfNames.Matrix] = matrix;

            var standardFont = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            // The text colour falls back to black when none is set.
            var brush = new PdfBrush(TextColor ?? new PdfRgbColor(0, 0, 0));


            string txt1 = string.IsNullOrEmpty(SignatureField.Signature.ContactInfo)
                ? ""
                : "Digitally signed by " + SignatureField.Signature.ContactInfo;
            string txt2 = string.IsNullOrEmpty(SignatureField.Signature.Reason) ? "" : "Reason: " + SignatureField.Signature.Reason;
            string txt3 = string.IsNullOrEmpty(SignatureField.Signature.Location) ? "" : "Location: " + SignatureField.Signature.Location;
            string txt4 = "";
            // The date line comes from the M entry of the signature dictionary, parsed as a PDF
            // date and formatted with the invariant culture.
            var cosTime = SignatureField.Signature.ClearControl[PdfNames.M] as PdfCosString;
            if (cosTime != null)
                txt4 = string.Format(CultureInfo.InvariantCulture, "{0}", PdfStringHelper.ParsePdfDate(cosTime.Value));

            double txt1width = standardFont.GetTextWidth(txt1);
            double txt2width = standardFont.GetTextWidth(txt2);
            double txt3width = standardFont.GetTextWidth(txt3);
            double txt4width = standardFont.GetTextWidth(txt4);

            double formWidth = Math.Max(txt1width, txt2width);
            formWidth = Math.Max(formWidth, txt3width);
            // The 2 units add a 1-unit margin on each side, matching the x offset of 1 used when
            // drawing.
            formWidth = Math.Max(formWidth, txt4width) + 2;

            // The height of 40 fits four 10-unit lines.
            var formObject = new PdfFormXObject(formWidth, 40);
            formObject.ContentStreamContainer[PdfNames.Name] = new PdfCosName("/n2");
            // The line position advances only when a line is drawn, so missing items leave no
            // gaps. For example, with only a reason and a location, they sit at 1 and 11.
            double lineTop = 1;
            if (txt1 != "")
            {
                formObject.Graphics.DrawString(txt1, standardFont, brush, 1, lineTop);
                lineTop += 10;
            }
            if (txt2 != "")
            {
                formObject.Graphics.DrawString(txt2, standardFont, brush, 1, lineTop);
                lineTop += 10;
            }
            if (txt3 != "")
            {
                formObject.Graphics.DrawString(txt3, standardFont, brush, 1, lineTop);
                lineTop += 10;
            }
            if (txt4 != "")
            {
                formObject.Graphics.DrawString(txt4, standardFont, brush, 1, lineTop);
                lineTop += 10;
            }


            // n0 is an empty form of the same size, drawn beneath the text.
            var n0 = new PdfFormXObject(formWidth, 40);
            n0.ContentStreamContainer[PdfNames.Name] = new PdfCosName("/n0");

            // Both forms are stretched to 100×100, whatever the text width. That form is then
            // scaled again to the widget size, so the text is distorted to fill the box.
            var matrixForm = new PdfFormXObject(100, 100);
            matrixForm.Graphics.DrawFormXObject(n0, 0, 0, matrixForm.Width, matrixForm.Height);
            matrixForm.Graphics.DrawFormXObject(formObject, 0, 0, matrixForm.Width, matrixForm.Height);
            appearance.Graphics.DrawFormXObject(matrixForm, 0, 0, width, height);
        }
    }
}
