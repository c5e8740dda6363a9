/*
 * Builds the normal appearance stream for one text box form widget and exposes its horizontal
 * alignment. The Align setter stores /Q and calls CreateAppearance. CreateAppearance reads the
 * widget rectangle, rotation, border insets, font and colour, plus the owning field's text, comb
 * and multiline flags. It writes a clipped content stream that draws the text line by line or cell
 * by cell. Each rebuild also rewrites the widget's /DR font dictionary and /DA string. When
 * auto-sizing uses the field's own Font, its size is changed during layout and set back to zero
 * afterwards.
 */
using System;
using System.Collections.Generic;

namespace Mivoza.Pdf.Forms
{
    public class PdfTextBoxWidget : PdfFieldWidget
    {
        public PdfTextBoxWidget() {}

        /// <summary>
        /// Wraps a widget dictionary that already exists in a document; the parameterless
        /// constructor is for new widgets.
        /// </summary>
        internal PdfTextBoxWidget(Core.Cos.PdfCosDictionary widgetDictionary)
            : base(widgetDictionary) {}

        /// <summary>
        /// Null when the owning field is not a text box field, which makes CreateAppearance return
        /// without drawing anything.
        /// </summary>
        internal PdfTextBoxField ChangeToolbar
        {
            get { return Field as PdfTextBoxField; }
        }

        public Graphics.PdfStringHorizontalAlign Align
        {
            get
            {
                // /Q is inheritable: the widget's own value wins, otherwise the nearest ancestor
                // on the /Parent chain that has one; -1 marks "not found".
                var parent = CosDict[Core.PdfNames.Parent] as Core.Cos.PdfCosDictionary;
                var alignment = CosDict.GetKeyValueAsInteger(Core.PdfNames.Q, -1);
                while (alignment == -1 && parent != null)
                {
                    alignment = parent.GetKeyValueAsInteger(Core.PdfNames.Q, -1);
                    parent = parent[Core.PdfNames.Parent] as Core.Cos.PdfCosDictionary;
                }

                if (alignment == -1)
                {
                    // With no /Q anywhere the result is 0, which is left-justified in the /Q
                    // convention.
                    alignment = 0;
                }

                return (Graphics.PdfStringHorizontalAlign) alignment;
            }

            set
            {
                // Comparing with the inherited value means that assigning the current alignment
                // writes nothing and skips the rebuild; a different value is stored on the widget
                // itself, overriding any parent.
                if (value != Align)
                {
                    CosDict[Core.PdfNames.Q] = new Core.Cos.PdfCosNumber((int) value);
                    CreateAppearance();
                }
            }
        }

        /// <summary>
        /// Rebuilds the normal appearance stream: border, comb dividers, font resources, DA string,
        /// then the text inside a /Tx BMC ... EMC block. A widget not yet in a text box field gets
        /// its appearance once it is in one.
        /// </summary>
        internal override void CreateAppearance()
        {
            // An empty rectangle or a field that is not a text box leaves the existing appearance
            // untouched.
            if (Rectangle.IsEmpty || ChangeToolbar == null)
            {
                return;
            }

            var bounds = Rectangle;
            var rotation = Rotation;
            var width = bounds.Width;
            var height = bounds.Height;
            // For quarter-turn rotations the box is laid out unrotated, so width and height swap;
            // e.g. a 20×200 rectangle rotated 90 is laid out as 200×20.
            switch (rotation)
            {
                case 90:
                case 270:
                case -90:
                case -270:
                    var temp = width;
                    width = height;
                    height = temp;
                    break;
            }

            NormalAppearance = new Annotations.PdfAnnotationAppearance(width, height);
            NormalAppearance.Graphics.Reset();
            var matrix = CreateMatrix();
            appearance.ContentStreamContainer[Core.PdfNames.Matrix] = matrix;
            CloseNode(appearance);
            // insets is used as left, bottom, right and top offsets; the clip rectangle is the box
            // minus these, so nothing drawn later paints over the border.
            var insets = ResolveAssembly(appearance, false);

            Pcl.ContentStreamBuilder.AddRotatedRectangle(
                appearance.Graphics.ContentStream.InternalStream,
                insets[0],
                insets[1],
                width - insets[0] - insets[2],
                height - insets[1] - insets[3],
                0);
            Pcl.ContentStreamBuilder.ClipNonzero(appearance.Graphics.ContentStream.InternalStream);

            // cellWidth stays 0 for non-comb fields and is only read in the comb branch.
            var cellWidth = 0.0;
            if (ChangeToolbar.Comb)
            {
                // Each of the MaxLength equal cells spans width/MaxLength; e.g. width 100 and
                // MaxLength 5 give 20-point cells.
                cellWidth = width/ChangeToolbar.MaxLength;
                // Dividers are drawn only when the field dictionary has /XFld and there is a left
                // inset, giving MaxLength-1 lines at the inner cell edges.
                if (ChangeToolbar.FieldDictionary["/XFld"] != null
                    && insets[0] > 0)
                {
                    var pen = new Graphics.PdfPen(BorderColor, 1);
                    for (var cell = 1; cell < ChangeToolbar.MaxLength; cell++)
                    {
                        appearance.Graphics.DrawLine(pen, cell*cellWidth, 0, cell*cellWidth, height);
                    }
                }
            }

            // Without a font the method stops after the border and any comb lines.
            if (Font == null)
            {
                return;
            }

            var defaultResources = CosDict[Core.PdfNames.DR] as Core.Cos.PdfCosDictionary;
            if (defaultResources == null)
            {
                defaultResources = new Core.Cos.PdfCosDictionary();
                CosDict[Core.PdfNames.DR] = defaultResources;
            }

            // A fresh font dictionary replaces any earlier /DR fonts, so only the current font is
            // listed, and /DA is regenerated to match it.
            var defaultFonts = new Core.Cos.PdfCosDictionary();
            defaultResources[Core.PdfNames.Font] = defaultFonts;
            defaultFonts[Font.Label] = Font.CosDictionary;
            var defaultAppearance = SortMethod(Font, TextColor);
            CosDict[Core.PdfNames.DA] = new Core.Cos.PdfCosString(defaultAppearance);

            // A null field text is treated as empty.
            var text = ChangeToolbar.Text ?? "";
            var font = appearanceFont ?? Font;
            Graphics.PdfTrueTypeFont trueTypeFont;
            // With no separate appearance font, a TrueType font switches to a local clone when the
            // text has a character above 255 or cannot be encoded in its current encoding, so the
            // shared Font is not altered.
            if (appearanceFont == null)
            {
                trueTypeFont = font as Graphics.PdfTrueTypeFont;
                if (trueTypeFont != null)
                {
                    var hasWideChars = false;
                    for (var index = 0; index < text.Length; index++)
                    {
                        if (text[index] > 255)
                        {
                            hasWideChars = true;
                            break;
                        }
                    }

                    if (hasWideChars || !trueTypeFont.Encoding.CanEncode(text))
                    {
                        font = trueTypeFont.CloneAsLocal();
                        font.ClearText(text);
                    }
                }
            }
            else
            {
                font.ClearText(text);
            }

            // The appearance's own resources must name the font actually drawn with, which may be
            // the clone rather than Font.
            var resources = appearance.ContentStreamContainer[Core.PdfNames.Resources] as Core.Cos.PdfCosDictionary;
            if (resources == null)
            {
                resources = new Core.Cos.PdfCosDictionary();
                appearance.ContentStreamContainer[Core.PdfNames.Resources] = resources;
            }

            var resourceFonts = resources[Core.PdfNames.Font] as Core.Cos.PdfCosDictionary;
            if (resourceFonts == null)
            {
                resourceFonts = new Core.Cos.PdfCosDictionary();
                resources[Core.PdfNames.Font] = resourceFonts;
            }

            resourceFonts[font.Label] = font.CosDictionary;
            var procSet = new Core.Cos.PdfCosArray();
            procSet.Add(Core.PdfNames.PDF);
            procSet.Add(Core.PdfNames.Text);
            procSet.Add(Core.PdfNames.ImageC);
            procSet.Add(Core.PdfNames.ImageB);
            procSet.Add(Core.PdfNames.ImageI);
            resources[Core.PdfNames.ProcSet] = procSet;

            // Opens the /Tx marked-content block and the text object; both are closed together at
            // the end.
            Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "/Tx BMC\nBT\n");
            var fontOperator = SortMethod(font, TextColor);
            // Size 0 means auto-size: start at 10, then for a single non-empty line scale it to
            // fill width minus 4, floor it at 4, and shrink it to 80% of the box height if the
            // glyph box would not fit. E.g. width 104 and text 50 wide at size 10 give scale 2 and
            // size 20. Multiline text stays at 10.
            var autoSize = Font.Size == 0;
            if (autoSize)
            {
                font.Size = 10f;
                if (!ChangeToolbar.Multiline
                    && text != "")
                {
                    var textWidth = font.GetTextWidth(text);
                    var scale = (width - 4)/textWidth;
                    font.Size = font.Size*scale;
                    if (font.Size < 4)
                    {
                        font.Size = 4f;
                    }

                    // Bounding-box values are in thousandths of the font size, hence the division
                    // by 1000.
                    var textHeight = (font.Metrics.BoundingBox.URY - font.Metrics.BoundingBox.LLY)*font.Size/1000;
                    if (textHeight >= height)
                    {
                        font.Size = font.Size*(0.8*height)/textHeight;
                    }
                }

                // The font operator is rebuilt because the size has changed.
                fontOperator = SortMethod(font, TextColor);
            }

            Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, fontOperator);
            Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "\n");

            // With an XFA form present, multiline text starts one point below the top minus
            // font.Extra, instead of two points plus one line of leading.
            var hasXfa = Field.Form != null ? Field.Form.Root[Core.PdfNames.XFA] != null : false;
            List<string> lines = null;
            var startY = 0.0;
            var lineSpacing = 1.20000004768372f;
            if (ChangeToolbar.Multiline)
            {
                var layoutOptions = new Graphics.PdfStringLayoutOptions();
                layoutOptions.Width = width - 4;
                layoutOptions.ForceLongWordsWrap = true;
                // Lines are split to width minus 4 with long words force-wrapped; single-line text
                // becomes one line centred vertically using font.Extra.
                lines = Pcl.TextLayoutHelper.SplitLines(text, font, layoutOptions);
                if (!hasXfa)
                {
                    startY = height - 2 - font.Size*lineSpacing;
                }
                else
                {
                    startY = height - 1 - font.Extra;
                }
            }
            else
            {
                lines = new List<string>();
                lines.Add(text);
                startY = (height - font.Extra)/2;
            }

            // A box too short for the first line starts the text at 1 point rather than below the
            // bottom.
            if (startY < 0)
            {
                startY = 1.0;
            }

            var offsetY = startY;

            var lineX = insets[0]*2;
            var previousX = 0.0;
            if (!ChangeToolbar.Comb)
            {
                // Td moves relative to the previous line start, so each line writes lineX minus
                // previousX and, after the first line, a downward step of one leading (size ×
                // 1.2).
                for (var lineIndex = 0; lineIndex < lines.Count; lineIndex++)
                {
                    switch (Align)
                    {
                        case Graphics.PdfStringHorizontalAlign.Left:
                        case Graphics.PdfStringHorizontalAlign.Justified:
                            // Left and Justified both indent by twice the left inset, at least 2
                            // points; no justification is applied.
                            lineX = Math.Max(insets[0]*2, 2);
                            break;
                        case Graphics.PdfStringHorizontalAlign.Center:
                            lineX = (width - font.GetTextWidth(lines[lineIndex]))/2;
                            break;
                        case Graphics.PdfStringHorizontalAlign.Right:
                            lineX = width - (insets[2] + 2) - font.GetTextWidth(lines[lineIndex]);
                            break;
                    }

                    Pcl.PdfSyntaxWriter.WriteReals(appearance.Graphics.ContentStream.InternalStream, lineX - previousX, offsetY);
                    Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "Td\n");
                    // Trailing CR/LF left by line splitting is trimmed before encoding, so those
                    // characters are not drawn.
                    var lineBytes = font.InternalEncodeString(lines[lineIndex].TrimEnd(new[] {'\r', '\n'}));
                    appearance.Graphics.ContentStream.InternalStream.Write(lineBytes, 0, lineBytes.Length);
                    Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, " Tj\n");

                    previousX = lineX;
                    offsetY = -font.Size*lineSpacing;
                }
            }
            else
            {
                // Only Left and Right are handled; any other alignment keeps startCell 0 and lays
                // out as Left. Right shifts the text so its last character lands in the last cell.
                var startCell = 0;
                switch (Align)
                {
                    case Graphics.PdfStringHorizontalAlign.Left:
                        startCell = 0;
                        break;
                    case Graphics.PdfStringHorizontalAlign.Right:
                        startCell = ChangeToolbar.MaxLength - text.Length;
                        break;
                }

                var previousCellX = 0.0;
                for (var charIndex = 0; charIndex < text.Length; charIndex++)
                {
                    var character = ChangeToolbar.Text.Substring(charIndex, 1);
                    var charWidth = font.GetTextWidth(character);
                    // Each character is centred in its cell; e.g. cellWidth 20, index 2 and glyph
                    // width 8 give 40 + 6 = 46, and Td receives the difference from the previous
                    // character's position.
                    var cellX = (startCell + charIndex)*cellWidth + (cellWidth - charWidth)/2;
                    var offsetX = cellX - previousCellX;
                    Pcl.PdfSyntaxWriter.WriteReals(appearance.Graphics.ContentStream.InternalStream, offsetX, offsetY);
                    Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "Td\n");
                    var charBytes = font.InternalEncodeString(text.Substring(charIndex, 1));
                    appearance.Graphics.ContentStream.InternalStream.Write(charBytes, 0, charBytes.Length);
                    Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, " Tj\n");
                    previousCellX = cellX;
                    // Only the first Td carries the vertical start; later characters stay on the
                    // same baseline.
                    offsetY = 0;
                }
            }

            // Auto-sizing changed the shared Font's size in place only when no clone was used, so
            // it is restored to 0 to keep the field auto-sized for the next rebuild.
            if (autoSize && Font == font)
            {
                Font.Size = 0;
            }

            // Closes the text object and marked content opened above, then finalizes the stream.
            Pcl.PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "ET\nEMC\n");
            appearance.Graphics.CompressAndClose();
        }
    }
}
