/*
 * Maps a push button widget's look onto its PDF annotation dictionary and redraws its normal
 * appearance stream from those settings. Rollover and down appearances live under /R and /D of
 * /AP, while caption, icon and icon layout live under /MK. Setters that store an entry create the
 * parent dictionary when it is missing, and setters that clear one drop the parent once it is
 * empty. SortComponent fills the cached appearance, icon and icon size fields back from a loaded
 * dictionary. The caption, icon, icon size, layout and alignment setters call CreateAppearance,
 * which sizes the box for rotation and hands it to DrawAppearance to clip the border and place
 * text and icon.
 */
using System;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Forms
{
    public class PdfPushButtonWidget : PdfFieldWidget
    {
        /// <summary>
        /// Cached wrapper for the /R stream of /AP, kept in step with the dictionary by
        /// RolloverAppearance and refilled by SortComponent.
        /// </summary>
        private PdfAnnotationAppearance rolloverAppearance;
        private PdfAnnotationAppearance downAppearance;
        /// <summary>
        /// Icon form drawn by DrawAppearance, whose stream is stored under /I of /MK.
        /// </summary>
        private PdfFormXObject icon;
        /// <summary>
        /// Drawing size of the icon, which can differ from the form's own size; DrawAppearance
        /// draws the icon only when both sides are positive.
        /// </summary>
        private PdfSize iconSize;

        public PdfPushButtonWidget() { }

        internal PdfPushButtonWidget(PdfCosDictionary dictionary) : base(dictionary) { }

        /// <summary>
        /// The owning field viewed as a push button field, or null when the field is of another
        /// type.
        /// </summary>
        internal PdfPushButtonField CopyDialog => Field as PdfPushButtonField;

        public PdfAnnotationAppearance RolloverAppearance
        {
            get => rolloverAppearance;
            set
            {
                // This is a reference comparison, so assigning the same object again leaves the
                // dictionary untouched.
                if (rolloverAppearance != value)
                {
                    rolloverAppearance = value;

                    if (rolloverAppearance != null)
                    {
                        var appearance_dict = CosDict[PdfNames.AP] as PdfCosDictionary;

                        if (appearance_dict == null)
                        {
                            appearance_dict = new PdfCosDictionary();
                            CosDict[PdfNames.AP] = appearance_dict;
                        }

                        // Overwrites any earlier rollover stream in /AP.
                        appearance_dict[PdfNames.R] = rolloverAppearance.ContentStreamContainer;
                    }
                    else
                    {
                        var appearance_dict = CosDict[PdfNames.AP] as PdfCosDictionary;

                        if (appearance_dict != null)
                        {
                            appearance_dict[PdfNames.R] = null;

                            // An /AP left with no entries is removed from the widget rather than
                            // kept empty.
                            if (appearance_dict.Count == 0)
                                CosDict[PdfNames.AP] = null;
                        }
                    }
                }
            }
        }

        public PdfAnnotationAppearance DownAppearance
        {
            get => downAppearance;
            set
            {
                if (downAppearance != value)
                {
                    downAppearance = value;

                    if (downAppearance != null)
                    {
                        var appearance_dict = CosDict[PdfNames.AP] as PdfCosDictionary;

                        if (appearance_dict == null)
                        {
                            appearance_dict = new PdfCosDictionary();
                            CosDict[PdfNames.AP] = appearance_dict;
                        }

                        // Overwrites any earlier down-state stream in /AP.
                        appearance_dict[PdfNames.D] = downAppearance.ContentStreamContainer;
                    }
                    else
                    {
                        var appearance_dict = CosDict[PdfNames.AP] as PdfCosDictionary;

                        if (appearance_dict != null)
                        {
                            appearance_dict[PdfNames.D] = null;

                            if (appearance_dict.Count == 0)
                                CosDict[PdfNames.AP] = null;
                        }
                    }
                }
            }
        }

        public PdfPushButtonHighlightMode HighlightMode
        {
            get
            {
                var mode = PdfPushButtonHighlightMode.None;

                // A missing /H reads as the empty string, which no case matches, so the mode stays
                // None; any other name outside I, O and P does the same.
                string mode_name = CosDict.GetKeyValueAsString("/H", "");

                switch (mode_name)
                {
                    case "/I":
                        mode = PdfPushButtonHighlightMode.Invert;
                        break;
                    case "/O":
                        mode = PdfPushButtonHighlightMode.Outline;
                        break;
                    case "/P":
                        mode = PdfPushButtonHighlightMode.Push;
                        break;
                }

                return mode;
            }
            // Writes the first letter of the enum name as a PDF name, so Invert gives /I and Push
            // gives /P; None gives /N, which the getter reads back as None through its default.
            set => CosDict[PdfNames.H] = new PdfCosName("/" + value.ToString().Substring(0, 1));
        }

        public string Caption
        {
            get
            {
                string caption = "";

                var appearance_ctrl = CosDict[PdfNames.MK] as PdfCosDictionary;

                // With no /MK dictionary, or no /CA in it, the caption reads as empty.
                if (appearance_ctrl != null)
                    caption = appearance_ctrl.GetKeyValueAsString("/CA", "");

                return caption;
            }
            set
            {
                // Null and empty both clear /CA instead of storing an empty string.
                if (!string.IsNullOrEmpty(value))
                {
                    PdfCosDictionary appearance_ctrl = CosDict[PdfNames.MK] as PdfCosDictionary;

                    if (appearance_ctrl == null)
                    {
                        appearance_ctrl = new PdfCosDictionary();
                        CosDict[PdfNames.MK] = appearance_ctrl;
                    }

                    appearance_ctrl[PdfNames.CA] = new PdfCosString(value);
                }
                else
                {
                    var appearance_ctrl = CosDict[PdfNames.MK] as PdfCosDictionary;

                    if (appearance_ctrl != null)
                    {
                        appearance_ctrl[PdfNames.CA] = null;

                        if (appearance_ctrl.Count == 0)
                            CosDict[PdfNames.MK] = null;
                    }
                }

                // The appearance is redrawn on every set, even when the caption is unchanged.
                CreateAppearance();
            }
        }

        public PdfFormXObject Icon
        {
            get => icon;
            set
            {
                if (icon != value)
                {
                    icon = value;

                    if (icon != null)
                    {
                        // A size the caller already gave is kept, and only a null or 0 by 0 size
                        // is replaced by the form's own size; for example, a 24 by 24 form with no
                        // size set gets a 24 by 24 icon size.
                        if (iconSize == null || iconSize.Height == 0 && iconSize.Width == 0)
                            iconSize = new PdfSize(icon.Width, icon.Height);

                        PdfCosDictionary appearance_dict = CosDict[PdfNames.MK] as PdfCosDictionary;

                        if (appearance_dict == null)
                        {
                            appearance_dict = new PdfCosDictionary();
                            CosDict[PdfNames.MK] = appearance_dict;
                        }

                        appearance_dict[PdfNames.I] = value.ContentStreamContainer;
                    }
                    else
                    {
                        var appearance_dict = CosDict[PdfNames.MK] as PdfCosDictionary;

                        if (appearance_dict != null)
                        {
                            appearance_dict[PdfNames.I] = null;

                            if (appearance_dict.Count == 0)
                                CosDict[PdfNames.MK] = null;
                        }
                    }

                    // The redraw sits inside the inequality check, so it runs only when the icon
                    // reference changed.
                    CreateAppearance();
                }
            }
        }

        public PdfSize IconSize
        {
            get => iconSize;
            set
            {
                if (iconSize != value)
                {
                    iconSize = value;
                    CreateAppearance();
                }
            }
        }

        public PdfPushButtonIconLayout IconLayout
        {
            get
            {
                var layout = PdfPushButtonIconLayout.NoIcon;

                var appearance_ctrl = CosDict[PdfNames.MK] as PdfCosDictionary;

                if (appearance_ctrl != null)
                    layout = (PdfPushButtonIconLayout) appearance_ctrl.GetKeyValueAsInteger("/TP", 0);

                return layout;
            }
            set
            {
                // Comparing through the getter avoids both a redraw and the creation of /MK when
                // the layout already matches.
                if (IconLayout != value)
                {
                    var appearance_ctrl = CosDict[PdfNames.MK] as PdfCosDictionary;

                    if (appearance_ctrl == null)
                    {
                        appearance_ctrl = new PdfCosDictionary();
                        CosDict[PdfNames.MK] = appearance_ctrl;
                    }

                    appearance_ctrl[PdfNames.TP] = new PdfCosNumber((int) value);
                    CreateAppearance();
                }
            }
        }

        public PdfStringHorizontalAlign Align
        {
            // A missing /Q reads as 1 and is cast to the enum as is.
            get => (PdfStringHorizontalAlign) CosDict.GetKeyValueAsInteger("/Q", 1);

            set
            {
                if (value != Align)
                {
                    CosDict[PdfNames.Q] = new PdfCosNumber((int) value);
                    CreateAppearance();
                }
            }
        }

        /// <summary>
        /// Rebuilds the cached fields from the dictionary after the base class has loaded it; an
        /// entry that is missing or is not a stream leaves the matching field as it was.
        /// </summary>
        internal override void SortComponent()
        {
            base.SortComponent();

            var appearance_dict = CosDict[PdfNames.AP] as PdfCosDictionary;

            if (appearance_dict != null)
            {
                var n_appearance_container = appearance_dict[PdfNames.N] as PdfCosStream;

                if (n_appearance_container != null)
                    appearance = new PdfAnnotationAppearance(n_appearance_container);

                var r_appearance_container = appearance_dict[PdfNames.R] as PdfCosStream;

                if (r_appearance_container != null)
                    rolloverAppearance = new PdfAnnotationAppearance(r_appearance_container);

                var d_appearance_container = appearance_dict[PdfNames.D] as PdfCosStream;

                if (d_appearance_container != null)
                    downAppearance = new PdfAnnotationAppearance(d_appearance_container);
            }

            var appearance_ctrl = CosDict[PdfNames.MK] as PdfCosDictionary;

            if (appearance_ctrl != null)
            {
                var icon_stream = appearance_ctrl[PdfNames.I] as PdfCosStream;

                if (icon_stream != null)
                {
                    icon = new PdfFormXObject(icon_stream);
                    // The loaded icon is drawn at its own size, as the Icon setter gives one.
                    iconSize = new PdfSize(icon.Width, icon.Height);
                }
            }
        }

        internal override void CreateAppearance()
        {
            // An empty rectangle returns at once and leaves any existing normal appearance
            // untouched.
            if (Rectangle.IsEmpty == true)
                return;

            var bounds = Rectangle;
            int rotation = Rotation;
            double width = bounds.Width;
            double height = bounds.Height;

            // Only these four quarter-turn values swap the sides, so a 100 by 20 rectangle at 90
            // degrees gets a 20 by 100 appearance, while 180 keeps 100 by 20.
            switch (rotation)
            {
                case 90:
                case 270:
                case -90:
                case -270:
                    double tmp = width;
                    width = height;
                    height = tmp;
                    break;
            }

            NormalAppearance = new PdfAnnotationAppearance(width, height);
            NormalAppearance.Graphics.Reset();
            // Stored as the form's /Matrix, which maps the appearance box into the widget's space
            // when it is drawn.
            var matrix = CreateMatrix();
            appearance.ContentStreamContainer[PdfNames.Matrix] = matrix;
            // Only the normal appearance is drawn here, and because /N is passed, the down-state
            // flag given to ResolveAssembly is false.
            DrawAppearance(appearance, "/N");
        }

        /// <summary>
        /// Draws one appearance stream: it resolves the border, clips to the inside of the border,
        /// then writes a text block with caption and icon when there is a font and a caption.
        /// </summary>
        private void DrawAppearance(PdfAnnotationAppearance targetAppearance, string appearanceKey)
        {
            double width = targetAppearance.Width;
            double height = targetAppearance.Height;

            CloseNode(targetAppearance);
            // Four border widths, used below as left, bottom, right and top offsets; the second
            // argument is true only for the /D key.
            double[] borderWidth = ResolveAssembly(targetAppearance, appearanceKey == "/D");
            // Clips to the box inside the borders, so a 100 by 20 box with 1 point borders gives a
            // clip rectangle at 1,1 measuring 98 by 18.
            ContentStreamBuilder.AddRotatedRectangle(targetAppearance.Graphics.ContentStream.InternalStream, borderWidth[0], borderWidth[1], width - borderWidth[0] - borderWidth[2], height - borderWidth[1] - borderWidth[3], 0);
            ContentStreamBuilder.ClipNonzero(targetAppearance.Graphics.ContentStream.InternalStream);

            string caption = Caption;

            // Without a font or a caption the method stops after the clip, because the icon and
            // the text are both drawn only inside this branch.
            if (Font != null && !string.IsNullOrEmpty(caption))
            {
                // When an appearance font is set, it takes over from the field font for the
                // resources and the encoded text, while the positions below are still measured
                // with Font.
                var font = appearanceFont != null ? appearanceFont : Font;
                font.ClearText(caption);

                var resources = targetAppearance.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

                if (resources == null)
                {
                    resources = new PdfCosDictionary();
                    targetAppearance.ContentStreamContainer[PdfNames.Resources] = resources;
                }

                var dict = resources[PdfNames.Font] as PdfCosDictionary;

                if (dict == null)
                {
                    dict = new PdfCosDictionary();
                    resources[PdfNames.Font] = dict;
                }

                // Registers the font under its label in /Resources /Font, replacing any entry with
                // the same label.
                dict[font.Label] = font.CosDictionary;

                var procSet = new PdfCosArray();
                procSet.Add(PdfNames.PDF);
                procSet.Add(PdfNames.Text);
                procSet.Add(PdfNames.ImageC);
                procSet.Add(PdfNames.ImageB);
                procSet.Add(PdfNames.ImageI);
                // The ProcSet array is rebuilt on each draw and replaces any earlier one.
                resources[PdfNames.ProcSet] = procSet;

                PdfSyntaxWriter.WriteText(targetAppearance.Graphics.ContentStream.InternalStream, "BT\n");
                string fontSetting = SortMethod(font, TextColor);

                // A font size of 0 is replaced by 10 and the setting string is built again; the
                // new size stays on the font object.
                if (font.Size == 0.0)
                {
                    font.Size = 10.0;
                    fontSetting = SortMethod(font, TextColor);
                }

                PdfSyntaxWriter.WriteText(targetAppearance.Graphics.ContentStream.InternalStream, fontSetting + "\n");

                // The baseline is centred vertically using Font.Extra, so height 20 with Extra 8
                // gives 6; a result below 0 becomes 1.
                double textY = (height - Font.Extra)/2.0;

                if (textY < 0.0)
                    textY = 1.0;

                // This is the starting x for any alignment the switch below does not name, and
                // each named alignment overwrites it.
                double textX = (width - (borderWidth[0] + 2.0)- (borderWidth[1] + 2.0) - Font.GetTextWidth(caption))/2.0;

                switch (Align)
                {
                    case PdfStringHorizontalAlign.Left:
                    case PdfStringHorizontalAlign.Justified:
                        // Left and Justified start at twice the left border, but at least 2: a
                        // border of 1 gives 2, and a border of 3 gives 6.
                        textX = Math.Max(borderWidth[0]*2.0, 2.0);
                        break;
                    case PdfStringHorizontalAlign.Center:
                        // Center ignores the borders, so width 100 with text width 40 gives 30.
                        textX = (width - Font.GetTextWidth(caption))/2.0;
                        break;
                    case PdfStringHorizontalAlign.Right:
                        // Right keeps 2 points plus the right border clear, so width 100, border 1
                        // and text width 40 give 57.
                        textX = width - (borderWidth[2] + 2.0) - Font.GetTextWidth(caption);
                        break;
                }

                // The icon is drawn only when it is set and both sides of the icon size are
                // positive; otherwise only the caption placement above applies.
                if (icon != null && iconSize.Width > 0.0 && iconSize.Height > 0.0)
                {
                    switch (IconLayout)
                    {
                        case PdfPushButtonIconLayout.NoIcon:
                            break;
                        case PdfPushButtonIconLayout.IconTop:
                        {
                            // Icon and caption are centred vertically together, with the caption
                            // above the icon: height 60, Extra 10 and icon height 30 give an icon
                            // y of 10 and a text y of 51.
                            double iconY = (height - Font.Extra - iconSize.Height)/2.0;
                            targetAppearance.Graphics.DrawFormXObject(icon, (targetAppearance.Width - iconSize.Width)/2.0, iconY, iconSize.Width, iconSize.Height);

                            textY = iconY + iconSize.Height + Font.Extra + 1.0;
                        }

                            break;
                        case PdfPushButtonIconLayout.IconBottom:
                        {
                            // Here the caption sits below the icon: height 60, Extra 10 and icon
                            // height 30 give an icon y of 21 and a text y of 11.
                            double iconY = (height - Font.Extra - iconSize.Height)/2.0 + Font.Extra + 1.0;

                            targetAppearance.Graphics.DrawFormXObject(icon, (targetAppearance.Width - iconSize.Width)/2.0, iconY, iconSize.Width, iconSize.Height);

                            textY = iconY - Font.Extra;
                        }

                            break;
                        case PdfPushButtonIconLayout.IconLeft:
                        {
                            // The icon is centred vertically on its own; it goes before the
                            // caption, which moves the text start right in every case except
                            // Right, where the icon is drawn 1 point left of the unchanged text.
                            double iconY = (height - iconSize.Height)/2.0;

                            switch (Align)
                            {
                                case PdfStringHorizontalAlign.Left:
                                case PdfStringHorizontalAlign.Justified:
                                    targetAppearance.Graphics.DrawFormXObject(icon, textX, iconY, iconSize.Width, iconSize.Height);
                                    textX = textX + iconSize.Width + 1.0;
                                    break;
                                case PdfStringHorizontalAlign.Center:
                                    // With Center, the icon straddles the text start, and the text
                                    // moves right by half the icon width plus 1.
                                    targetAppearance.Graphics.DrawFormXObject(icon, textX - iconSize.Width/2.0, iconY, iconSize.Width, iconSize.Height);
                                    textX = textX + iconSize.Width/2.0 + 1.0;
                                    break;
                                case PdfStringHorizontalAlign.Right:
                                    targetAppearance.Graphics.DrawFormXObject(icon, textX - iconSize.Width - 1.0, iconY, iconSize.Width, iconSize.Height);
                                    break;
                            }
                        }

                            break;
                        case PdfPushButtonIconLayout.IconRight:
                        {
                            double iconY = (height - iconSize.Height)/2.0;

                            switch (Align)
                            {
                                case PdfStringHorizontalAlign.Left:
                                case PdfStringHorizontalAlign.Justified:
                                    // The icon is placed 1 point after the end of the caption,
                                    // measured with Font.
                                    targetAppearance.Graphics.DrawFormXObject(icon, textX + Font.GetTextWidth(caption) + 1.0, iconY, iconSize.Width, iconSize.Height);
                                    break;
                                case PdfStringHorizontalAlign.Center:
                                    // The text shifts left by half the icon width before the icon
                                    // is placed after it.
                                    textX -= iconSize.Width/2.0;
                                    targetAppearance.Graphics.DrawFormXObject(icon, textX + Font.GetTextWidth(caption) + 1.0, iconY, iconSize.Width, iconSize.Height);
                                    break;
                                case PdfStringHorizontalAlign.Right:
                                    // The text shifts left by the full icon width, so the icon
                                    // ends 1 point past where the caption ended before the shift.
                                    textX -= iconSize.Width;
                                    targetAppearance.Graphics.DrawFormXObject(icon, textX + Font.GetTextWidth(caption) + 1.0, iconY, iconSize.Width, iconSize.Height);
                                    break;
                            }
                        }

                            break;
                        case PdfPushButtonIconLayout.IconOnly:
                        case PdfPushButtonIconLayout.IconOverlay:
                        {
                            // IconOnly and IconOverlay centre the icon in the whole appearance,
                            // and IconOverlay then writes the caption over it.
                            targetAppearance.Graphics.DrawFormXObject(icon, (targetAppearance.Width - iconSize.Width)/2.0, (targetAppearance.Height - iconSize.Height)/2.0, iconSize.Width, iconSize.Height);
                        }
                            break;
                    }
                }

                // Positions the text with Td and shows the encoded caption bytes with Tj; IconOnly
                // still gets the font setting and an empty text block.
                if (IconLayout != PdfPushButtonIconLayout.IconOnly)
                {
                    PdfSyntaxWriter.WriteReals(targetAppearance.Graphics.ContentStream.InternalStream, new double[] { textX, textY });
                    PdfSyntaxWriter.WriteText(targetAppearance.Graphics.ContentStream.InternalStream, "Td\n");

                    // Encoded with font, which may be the appearance font rather than Font.
                    byte[] code = font.InternalEncodeString(caption);
                    targetAppearance.Graphics.ContentStream.InternalStream.Write(code, 0, code.Length);

                    PdfSyntaxWriter.WriteText(targetAppearance.Graphics.ContentStream.InternalStream, " Tj\n");
                }

                // The text block opened above is closed with or without a caption drawn in it.
                PdfSyntaxWriter.WriteText(targetAppearance.Graphics.ContentStream.InternalStream, "ET\n");

                targetAppearance.Graphics.CompressAndClose();
            }
        }
    }
}
