/*
 * Draws the normal appearance of a combo box widget: a clip rectangle inset by the widget's
 * margins and, when a font is set and the owning field has a selection, the selected item's
 * display name as one line of text. CreateAppearance swaps width and height for quarter-turn
 * rotations, builds a new appearance, and records the font both in the widget's /DR and in the
 * appearance stream's resources, along with a /DA string. PdfListField calls it on every widget
 * whenever the selected index changes, and ReplaceQueue supplies the owning field as a
 * PdfComboBoxField, or null for any other field type.
 */
using System;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Rendering;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Forms
{
    public class PdfComboBoxWidget : PdfFieldWidget
    {
        public PdfComboBoxWidget()
        {
        }


        internal PdfComboBoxWidget(PdfCosDictionary dictionary)
            : base(dictionary)
        {
        }


        internal PdfComboBoxField ReplaceQueue
        {
            get
            {
                return Field as PdfComboBoxField;
            }
        }

        internal override void CreateAppearance()
        {
            // An empty rectangle leaves the current appearance untouched.
            if (Rectangle.IsEmpty)
            {
                return;
            }


            PdfStandardRectangle rectangle = Rectangle;

            int rotation = Rotation;

            double width = rectangle.Width;
            double height = rectangle.Height;

            // For quarter-turn rotations width and height trade places, so a 100-by-20 rectangle
            // yields a 20-by-100 appearance; any other rotation keeps them as they are.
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

            NormalAppearance.Graphics.Reset();

            PdfCosArray matrix = CreateMatrix();

            appearance.ContentStreamContainer[PdfNames.Matrix] = matrix;

            CloseNode(appearance);

            // margins holds four insets that the clip below uses in the order left, bottom, right,
            // top.
            double[] margins = ResolveAssembly(appearance, false);


            // Example: a 100-by-20 box with every margin 1 clips to x 1, y 1, width 98, height 18.
            ContentStreamBuilder.AddRotatedRectangle(appearance.Graphics.ContentStream.InternalStream, margins[0], margins[1], width - margins[0] - margins[2], height - margins[1] - margins[3], 0);

            ContentStreamBuilder.ClipNonzero(appearance.Graphics.ContentStream.InternalStream);

            // With no font or no selection, the appearance is only the clip path and no text is
            // written.
            if (Font == null || ReplaceQueue.SelectedIndex == -1)
            {
                return;
            }

            PdfCosDictionary resources = CosDict[PdfNames.DR] as PdfCosDictionary;

            if (resources == null)
            {
                resources = new PdfCosDictionary();
                CosDict[PdfNames.DR] = resources;
            }

            // A new font dictionary replaces any previous /Font entry in /DR, so it holds only the
            // current font under its label.
            PdfCosDictionary fonts = new PdfCosDictionary();
            resources[PdfNames.Font] = fonts;
            fonts[Font.Label] = Font.CosDictionary;
            // The /DA string is built with the font's own size, even when that size is 0.
            string defaultAppearance = SortMethod(Font, TextColor);

            CosDict[PdfNames.DA] = new PdfCosString(defaultAppearance);

            // Unlike /DR, the appearance's existing /Font dictionary is reused, and only the
            // current font's entry is added or replaced.
            PdfCosDictionary appearanceResources = appearance.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

            if (appearanceResources == null)
            {
                appearanceResources = new PdfCosDictionary();
                appearance.ContentStreamContainer[PdfNames.Resources] = appearanceResources;
            }

            PdfCosDictionary appearanceFonts = appearanceResources[PdfNames.Font] as PdfCosDictionary;

            if (appearanceFonts == null)
            {
                appearanceFonts = new PdfCosDictionary();
                appearanceResources[PdfNames.Font] = appearanceFonts;
            }

            appearanceFonts[Font.Label] = Font.CosDictionary;

            PdfCosArray procSet = new PdfCosArray();
            procSet.Add(PdfNames.PDF);
            procSet.Add(PdfNames.Text);
            procSet.Add(PdfNames.ImageC);
            procSet.Add(PdfNames.ImageB);
            procSet.Add(PdfNames.ImageI);

            appearanceResources[PdfNames.ProcSet] = procSet;

            // The text sits inside /Tx BMC ... EMC marked content and a BT ... ET text object.
            PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "/Tx BMC\nBT\n");
            string fontSetting = SortMethod(Font, TextColor);

            // A size of 0 is replaced by 10 only while the operator string for the stream is
            // built, then restored, so the stored font and /DA keep 0.
            if (Font.Size == 0)
            {
                Font.Size = 10;
                fontSetting = SortMethod(Font, TextColor);
                Font.Size = 0;
            }

            PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, fontSetting);
            PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "\n");

            // Example: height 20 and Font.Extra 10 give textY 5; when Extra exceeds the height the
            // result is negative, and 1 is used instead.
            double textY = (height - Font.Extra) / 2;

            if (textY < 0)
            {
                textY = 1;
            }

            // The left offset is twice the left margin but at least 2: margin 1 gives 2, margin 3
            // gives 6.
            double textX = System.Math.Max(margins[0] * 2, 2);

            PdfSyntaxWriter.WriteReals(appearance.Graphics.ContentStream.InternalStream, new double[] { textX, textY });

            PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "Td\n");


            // The display name, not the export value, is encoded by the font and written as bytes
            // before the Tj operator.
            byte[] textBytes = Font.InternalEncodeString(ReplaceQueue.SelectedItem.Name);

            appearance.Graphics.ContentStream.InternalStream.Write(textBytes, 0, textBytes.Length);

            PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, " Tj\n");
            PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "ET\nEMC\n");

            appearance.Graphics.CompressAndClose();
        }
    }
}
