/*
 * Models a PDF free text annotation whose visible box is regenerated from its own dictionary
 * whenever a property changes. Text, interior colour, border width, font and text colour are
 * stored as entries of the annotation dictionary. Font and text colour share the /DA string:
 * GetAppearanceFontString writes it, TextColor parses the colour back out of it, and SortComponent
 * recovers the font from it when an existing dictionary is loaded. Each setter that affects the
 * look calls CreateAppearance, which draws border, clip, background and laid-out text into the
 * normal appearance stream.
 */
namespace Mivoza.Pdf.Annotations
{
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Graphics;
    using Mivoza.Pdf.Pcl;
    using System;
    using System.Collections.Generic;
    using System.Globalization;

    /// <summary>
    /// Represents a free text annotation (PDF 1.3).
    /// </summary>
    public class PdfFreeTextAnnotation : PdfMarkupAnnotation
    {
        /// <summary>
        /// Font used for the /DA string and for painting; it is set by the Font setter or recovered
        /// by SortComponent, and CreateAppearance stops before drawing text while it is null.
        /// </summary>
        private PdfFont _defaultResource;

        /// <summary>
        /// Creates new instance of the PdfFreeTextAnnotation class.
        /// </summary>
        public PdfFreeTextAnnotation()
        {
            // The order below matters: /DA gets a preset value first, BorderColor then rewrites
            // /DA with only the colour (the font is still null), and the Font setter finally reads
            // that colour back through TextColor so black is kept.
            CosDict[PdfNames.Subtype] = PdfNames.FreeText;
            CosDict[PdfNames.DA] = new PdfCosString("/Courier 12 Tf 0 0 0 rg");
            BorderColor = new PdfRgbColor(0, 0, 0);
            BorderWidth = 1;
            Font = new PdfStandardFont(PdfStandardFontFace.Courier, 12);
            annotationType = PdfAnnotationType.FreeText;
        }

        /// <summary>
        /// Wraps an existing dictionary; SortComponent rebuilds the font from the stored /DA
        /// instead of writing new defaults.
        /// </summary>
        internal PdfFreeTextAnnotation(PdfCosDictionary cosObject)
            : base(cosObject)
        {
            annotationType = PdfAnnotationType.FreeText;
            SortComponent();
        }

        /// <summary>
        /// Gets or sets text of the annotation. The default value is null.
        /// </summary>
        public override string Contents
        {
            get
            {
                return base.Contents;
            }
            set
            {
                // Assigning an equal value does nothing, so no appearance is rebuilt for a no-op.
                if (value != this.Contents)
                {
                    if (value != null)
                    {
                        // PdfString because of unicode
                        CosDict[PdfNames.Contents] = new PdfCosString(value);
                    }
                    else
                    {
                        // A null text still regenerates the appearance, which then lays out no
                        // lines.
                        CosDict[PdfNames.Contents] = null;
                    }
                    CreateAppearance();
                }
            }
        }

        /// <summary>
        /// Gets or sets color of the annotation (Gray, RGB or CMYK).
        /// </summary>
        /// <exception cref="System.ArgumentOutOfRangeException">Value is not Gray, RGB or CMYK color type.</exception>
        public PdfColor InteriorColor
        {
            // Reads /C and chooses the colour type by component count: 1 is gray, 3 is RGB and 4
            // is CMYK; any other count, or a missing array, gives null.
            get
            {
                PdfColor color = null;
                // array
                PdfCosArray array = CosDict[PdfNames.C] as PdfCosArray;
                if (array != null)
                {
                    double[] doubles = array.ReadArrayData();
                    switch (doubles.Length)
                    {
                        // gray
                        case 1:
                            color = new PdfGrayColor(doubles[0]);
                            break;
                        // rgb
                        case 3:
                            // Components in 0..1 become bytes by scaling and rounding half up,
                            // e.g. 0.5 gives 127.5 + 0.5 = 128.
                            color = new PdfRgbColor((byte)((255 * doubles[0]) + 0.5), (byte)((255 * doubles[1]) + 0.5), (byte)((255 * doubles[2]) + 0.5));
                            break;
                        // cmyk
                        case 4:
                            color = new PdfCmykColor(doubles[0], doubles[1], doubles[2], doubles[3]);
                            break;
                    }
                }
                return color;
            }
            set
            {
                if (value != null)
                {
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                    {
                        throw new ArgumentOutOfRangeException("InteriorColor", "InteriorColor must be Gray, RGB or CMYK.");
                    }

                    // The components are written to /C as they are; the getter later picks the
                    // colour type from how many there are.
                    double[] doubles = value.Components;
                    CosDict[PdfNames.C] = new PdfCosArray(doubles);
                }
                else
                {
                    // Null clears /C, so CreateAppearance skips the background fill.
                    CosDict[PdfNames.C] = null;
                }
                CreateAppearance();
            }
        }

        /// <summary>
        /// Gets or sets color of the annotation border (Gray, RGB or CMYK).
        /// </summary>
        /// <exception cref="System.ArgumentOutOfRangeException">Value is not Gray, RGB or CMYK color type.</exception>
        public PdfColor BorderColor
        {
            get
            {
                // The border colour has no entry of its own: it is read from and written to the
                // text colour in /DA, so changing either one changes both.
                return this.TextColor;
            }
            set
            {
                if (value != null)
                {
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                    {
                        throw new ArgumentOutOfRangeException("BorderColor", "BorderColor must be Gray, RGB or CMYK.");
                    }
                }
                this.TextColor = value;
            }
        }

        /// <summary>
        /// Gets or sets width in points of the annotation border. The default value is 1.
        /// </summary>
        /// <exception cref="System.ArgumentOutOfRangeException">Value of the BorderWidth is negative.</exception>
        public double BorderWidth
        {
            get
            {
                // 1 is returned when there is no /BS dictionary or it has no /W number.
                double width = 1;
                PdfCosDictionary borderStyleDict = CosDict[PdfNames.BS] as PdfCosDictionary;
                if (borderStyleDict != null)
                {
                    width = borderStyleDict.GetKeyValueAsNumber("/W", 1);
                }
                return width;
            }
            set
            {
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("BorderWidth");
                }
                // An unchanged width leaves /BS alone and does not rebuild the appearance.
                if (value != this.BorderWidth)
                {
                    PdfCosDictionary borderStyle = CosDict[PdfNames.BS] as PdfCosDictionary;
                    if (borderStyle == null)
                    {
                        // The /BS dictionary is created only when missing; an existing one keeps
                        // its other entries and just gets a new /W.
                        borderStyle = new PdfCosDictionary();
                        CosDict[PdfNames.BS] = borderStyle;
                        borderStyle[PdfNames.S] = PdfNames.S;
                    }

                    borderStyle[PdfNames.W] = new PdfCosNumber(value);
                    CreateAppearance();
                }
            }
        }

        /// <summary>
        /// Gets or sets the font of the annotation text.
        /// </summary>
        public PdfFont Font
        {
            get
            {
                return this._defaultResource;
            }
            set
            {
                // TextColor is read from the current /DA before UpdateDefaultAppearance overwrites
                // it, so the colour survives a font change.
                this._defaultResource = value;
                UpdateDefaultAppearance(_defaultResource, TextColor);
                CreateAppearance();
            }
        }

        /// <summary>
        /// Gets or sets text color of the annotation (Gray, RGB or CMYK).
        /// </summary>
        /// <exception cref="System.ArgumentOutOfRangeException">Value is not Gray, RGB or CMYK color type.</exception>
        public PdfColor TextColor
        {
            // Parses the colour from the /DA-style string returned by DisconnectDockingPane,
            // scanning tokens from the end so the last colour operator wins.
            get
            {
                PdfColor color = null;
                // An empty string means no colour is defined and null is returned.
                string tf = FieldDictionaryHelper.DisconnectDockingPane(this.CosDict);
                if (tf != "")
                {
                    string[] strings = tf.Split(new char[] { ' ', '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = strings.Length - 1; i >= 0; i--)
                    {
                        switch (strings[i])
                        {
                            // gray
                            case "g":
                                {
                                    // Operands come before their operator, so they are read
                                    // backwards from i - 1.
                                    double val = double.Parse(strings[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    color = new PdfGrayColor(val);
                                    break;
                                }
                            // rgb
                            case "rg":
                                {
                                    double val1 = double.Parse(strings[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    double val2 = double.Parse(strings[i - 2], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    double val3 = double.Parse(strings[i - 3], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    // The operand read first is the last one written, so val3 is
                                    // red and val1 is blue; e.g. "1 0 0 rg" gives val3 = 1 and red
                                    // 255.
                                    color = new PdfRgbColor((byte)((val3 * 255) + 0.5), (byte)((val2 * 255) + 0.5), (byte)((val1 * 255) + 0.5));
                                    break;
                                }
                            // cmyk
                            case "k":
                                {
                                    double val1 = double.Parse(strings[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    double val2 = double.Parse(strings[i - 2], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    double val3 = double.Parse(strings[i - 3], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    double val4 = double.Parse(strings[i - 4], NumberStyles.Float, CultureInfo.InvariantCulture);
                                    // val4 is the first written operand (cyan), val1 the last
                                    // (black).
                                    color = new PdfCmykColor(val4, val3, val2, val1);
                                    break;
                                }
                            // custom color space /CS0CS sc 
                            case "sc":
                                {
                                    // Collects every number directly before "sc", walking back
                                    // until a non-numeric token such as a colour space name; e.g.
                                    // "/CS0 cs 0.2 0.4 0.6 sc" yields three components and an RGB
                                    // colour.
                                    List<double> components = new List<double>();
                                    for (int j = i - 1; j >= 0; j--)
                                    {
                                        double val = 0;
                                        if (!double.TryParse(strings[j], NumberStyles.Float, CultureInfo.InvariantCulture, out val))
                                        {
                                            break;
                                        }
                                        components.Insert(0, val);
                                    }
                                    switch (components.Count)
                                    {
                                        // gray
                                        case 1:
                                            color = new PdfGrayColor(components[0]);
                                            break;
                                        // rgb
                                        case 3:
                                            color = new PdfRgbColor((byte)((components[0] * 255) + 0.5), (byte)((components[1] * 255) + 0.5), (byte)((components[2] * 255) + 0.5));
                                            break;
                                        // cmyk
                                        case 4:
                                            color = new PdfCmykColor(components[0], components[1], components[2], components[3]);
                                            break;
                                    }
                                    break;
                                }
                        }
                        // The first recognised operator from the end ends the scan; an "sc" with
                        // an unsupported count leaves color null and scanning continues.
                        if (color != null)
                        {
                            break;
                        }
                    }
                }
                return color;
            }
            set
            {
                if (value != null)
                {
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                    {
                        throw new ArgumentOutOfRangeException("TextColor", "TextColor must be Gray, RGB or CMYK.");
                    }
                }
                // The new colour is combined with the current font; a null colour leaves only the
                // font part in /DA.
                UpdateDefaultAppearance(_defaultResource, value);
                CreateAppearance();
            }
        }

        internal override PdfStandardRectangle Rectangle
        {
            get
            {
                return base.Rectangle;
            }
            set
            {
                // A new rectangle changes the size of the box, so the appearance is rebuilt to
                // match.
                base.Rectangle = value;
                CreateAppearance();
            }
        }

        /// <summary>
        /// Loads the font named in the default appearance string.
        /// </summary>
        internal override void SortComponent()
        {
            // Finds the "Tf" operator in the /DA string and takes the token two before it as the
            // font name and the one before as the size; e.g. "/Helv 12 Tf 0 g" splits into Helv,
            // 12, Tf, 0, g and gives "/Helv" with size 12.
            base.SortComponent();
            string tfName = "";
            double tfSize = 0;
            string tf = FieldDictionaryHelper.DisconnectDockingPane(this.CosDict);
            if (tf != "")
            {
                // Splitting also on '/' strips the slash from names, which is why it is put back
                // below.
                string[] strings = tf.Split(new char[] { ' ', '/' }, StringSplitOptions.RemoveEmptyEntries);
                // The scan runs backwards without stopping, so when several Tf operators appear
                // the first one in the string decides.
                for (int i = strings.Length - 1; i >= 0; i--)
                {
                    if (strings[i] == "Tf")
                    {
                        if (i - 2 >= 0)
                        {
                            tfName = "/" + strings[i - 2];
                        }
                        // A size that does not parse leaves tfSize at 0.
                        double.TryParse(strings[i - 1], NumberStyles.Float, CultureInfo.InvariantCulture, out tfSize);
                    }
                }
            }
            if (tfName != "")
            {
                // BuildNode looks up the dictionary for the font name; when nothing is found, or
                // loading fails, _defaultResource stays as it was.
                PdfCosDictionary tfObject = FieldDictionaryHelper.BuildNode(this.CosDict, tfName);
                if (tfObject != null)
                {
                    _defaultResource = PdfFont.Load(tfObject);
                    if (_defaultResource != null)
                    {
                        _defaultResource.Size = tfSize;
                    }
                }
            }
        }

        /// <summary>
        /// Rewrites /DA from font and colour and registers the font under /DR /Font so the name in
        /// /DA resolves.
        /// </summary>
        private void UpdateDefaultAppearance(PdfFont defaultResource, PdfColor color)
        {
            // create DA string
            string defaultappearance = GetAppearanceFontString(defaultResource, color);
            CosDict[PdfNames.DA] = new PdfCosString(defaultappearance);
            if (defaultResource != null)
            {
                PdfCosDictionary dr = CosDict[PdfNames.DR] as PdfCosDictionary;
                if (dr == null)
                {
                    dr = new PdfCosDictionary();
                    CosDict[PdfNames.DR] = dr;
                }
                // A fresh font dictionary replaces the old one, so /DR /Font afterwards holds only
                // this font.
                PdfCosDictionary fonts = new PdfCosDictionary();
                fonts[defaultResource.Label] = defaultResource.CosDictionary;
                dr[PdfNames.Font] = fonts;
            }
        }

        /// <summary>
        /// Builds the operator text "label size Tf" followed by the colour operator picked by
        /// component count, e.g. a 12 point font with gray 0.5 gives "label 12 Tf 0.5 g ".
        /// </summary>
        private string GetAppearanceFontString(PdfFont defaultResource, PdfColor color)
        {
            string daFont = "";
            if (defaultResource != null)
            {
                // Invariant culture keeps '.' as decimal separator as PDF syntax needs, and
                // 0.###### writes at most six decimals with no trailing zeros.
                daFont = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1:0.######} Tf ", defaultResource.Label, defaultResource.Size);
            }
            string daColor = "";
            if (color != null)
            {
                double[] components = color.Components;
                switch (components.Length)
                {
                    // gray
                    case 1:
                        daColor = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.######} g ", components[0]);
                        break;
                    // rgb
                    case 3:
                        daColor = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.######} {1:0.######} {2:0.######} rg ", components[0], components[1], components[2]);
                        break;
                    // cmyk
                    case 4:
                        daColor = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.######} {1:0.######} {2:0.######} {3:0.######} k ", components[0], components[1], components[2], components[3]);
                        break;
                }
            }
            // Either part may be empty; with neither font nor a colour of 1, 3 or 4 components the
            // result is an empty string.
            return daFont + daColor;
        }

        internal override void CreateAppearance()
        {
            // An empty rectangle leaves nothing to draw, so the existing appearance is kept.
            if (this.Rectangle.IsEmpty)
            {
                return;
            }

            // normal
            {
                PdfStandardRectangle rect = this.Rectangle;
                int rotation = this.Rotation;
                double width = rect.Width;
                double height = rect.Height;
                // For a quarter turn the box is drawn with width and height swapped, and the
                // matrix from CreateMatrix turns it into place.
                if (rotation == 90 || rotation == 270 || rotation == -90 || rotation == -270)
                {
                    double t = width;
                    width = height;
                    height = t;
                }

                this.NormalAppearance = new PdfAnnotationAppearance(width, height);
                this.NormalAppearance.Graphics.Reset();

                // matrix
                PdfCosArray matrix = this.CreateMatrix();
                this.appearance.ContentStreamContainer[PdfNames.Matrix] = matrix;

                // resources
                PdfCosDictionary resources = this.appearance.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
                if (resources == null)
                {
                    resources = new PdfCosDictionary();
                    this.appearance.ContentStreamContainer[PdfNames.Resources] = resources;
                }
                double[] border;
                {
                    // procset
                    PdfCosArray procset = new PdfCosArray();
                    procset.Add(PdfNames.PDF);
                    procset.Add(PdfNames.Text);
                    procset.Add(PdfNames.ImageC);
                    procset.Add(PdfNames.ImageB);
                    procset.Add(PdfNames.ImageI);
                    resources[PdfNames.ProcSet] = procset;

                    // opacity
                    if (this.Opacity < 1.0 && this.Opacity >= 0.0)
                    {
                        // fill
                        PdfCosDictionaryContainer gsdics = new PdfCosDictionaryContainer();
                        gsdics[PdfNames.Type] = PdfNames.ExtGState;
                        gsdics[PdfNames.CA] = new PdfCosNumber(Opacity);
                        gsdics[PdfNames.ca] = new PdfCosNumber(Opacity);
                        // extgstate
                        PdfCosDictionary egs = new PdfCosDictionary();
                        egs["/Opacity"] = gsdics;
                        resources[PdfNames.ExtGState] = egs;
                        PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "/Opacity gs\r\n");
                    }

                    // border
                    border = this.DrawBorder(this.appearance, false);
                    ContentStreamBuilder.AddRotatedRectangle(appearance.Graphics.ContentStream.InternalStream, border[0], border[1], width - border[0] - border[2], height - border[1] - border[3], 0);
                    ContentStreamBuilder.ClipNonzero(appearance.Graphics.ContentStream.InternalStream);

                    // The background is filled after the clip is set, so it covers only the area
                    // inside the border.
                    PdfColor interiorColor = InteriorColor;
                    if (interiorColor != null)
                    {
                        this.FillBackground(appearance, interiorColor);
                    }
                } // procseterEnd

                // font
                if (Font == null)
                {
                    // Without a font the appearance keeps the border and background but no text is
                    // written.
                    return;
                }

                // resources
                PdfCosDictionary dr = this.CosDict[PdfNames.DR] as PdfCosDictionary;
                if (dr == null)
                {
                    dr = new PdfCosDictionary();
                    this.CosDict[PdfNames.DR] = dr;
                }
                // fonts
                PdfCosDictionary f = new PdfCosDictionary();
                // /DR /Font is replaced by a dictionary holding only the current font, and /DA is
                // rewritten from it just below.
                dr[PdfNames.Font] = f;
                f[Font.Label] = Font.CosDictionary;
                // default appearance
                string da = GetAppearanceFontString(Font, TextColor);
                this.CosDict[PdfNames.DA] = new PdfCosString(da);
                string text = Contents;
                // OrderContext may give back a different font for the text; that font is then the
                // one registered in the stream resources and used for encoding and metrics.
                PdfFont paintFont = FieldDictionaryHelper.OrderContext(Font, text, new Dictionary<string, object>());

                if (paintFont != Font)
                {
                    paintFont.ClearText(text);
                }
                {
                    PdfCosDictionary fonts = resources[PdfNames.Font] as PdfCosDictionary;
                    if (fonts == null)
                    {
                        fonts = new PdfCosDictionary();
                        resources[PdfNames.Font] = fonts;
                    }
                    fonts[paintFont.Label] = paintFont.CosDictionary;
                    // begin marked context
                    PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "/Tx BMC\nBT\n");
                    string fontAppearance = this.GetAppearanceFontString(paintFont, TextColor);
                    // font
                    PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, fontAppearance);
                    PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "\n");

                    List<string> lines = null;
                    double tY = 0.0;

                    // Lines are placed 1.2 times the font size apart.
                    double leading = 1.2f;
                    PdfStringLayoutOptions layoutOptions = new PdfStringLayoutOptions();
                    layoutOptions.Width = width;
                    lines = TextLayoutHelper.SplitLines(text, paintFont, layoutOptions);
                    // The first baseline sits 2 points plus one leading below the top, e.g. height
                    // 50 and size 12 give 50 - 2 - 14.4 = 33.6; when the box is too low for that
                    // it is put at 1.
                    tY = height - 2 - paintFont.Size * leading; // -2 point offset from top
                    if (tY < 0) tY = 1;
                    double offsetY = tY;

                    double offsetX = border[0] * 2;
                    double previousOffsetX = 0.0;
                    for (int i = 0; i < lines.Count; i++)
                    {
                        // The left margin is twice the left border inset with a floor of 2 points,
                        // so a 1 point border gives 2.
                        offsetX = Math.Max(border[0] * 2, 2);
                        // Td moves relative to the start of the previous line, so the first line
                        // moves by (offsetX, tY) and each later one by (0, -size times leading).
                        PdfSyntaxWriter.WriteReals(appearance.Graphics.ContentStream.InternalStream, new double[] { offsetX - previousOffsetX, offsetY });
                        PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "Td\n");
                        // Line breaks are trimmed from each line before encoding, and the font's
                        // encoded bytes are written directly as the operand of Tj.
                        byte[] textBytes = paintFont.InternalEncodeString(lines[i].TrimEnd(new char[] { '\r', '\n' }));
                        appearance.Graphics.ContentStream.InternalStream.Write(textBytes, 0, textBytes.Length);
                        PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, " Tj\n");
                        previousOffsetX = offsetX;
                        offsetY = -paintFont.Size * leading;
                    }

                    // end marked context
                    PdfSyntaxWriter.WriteText(appearance.Graphics.ContentStream.InternalStream, "ET\nEMC\n");
                } // fontEnd

                // The stream is closed only once all content is written; the early return for a
                // missing font skips this call.
                appearance.Graphics.CompressAndClose();
            }
        }

        /// <summary>
        /// Strokes a rectangle in the border colour and returns the left, top, right and bottom
        /// insets it used; nothing is drawn and all insets are 0 when the colour is null or the
        /// width is 0.
        /// </summary>
        private double[] DrawBorder(PdfAnnotationAppearance appearance, bool down)
        {
            PdfColor color = BorderColor;
            double width = this.BorderWidth;
            double left = 0.0;
            double top = 0.0;
            double right = 0.0;
            double bottom = 0.0;
            // if color is not transparent
            if (color != null && width > 0)
            {
                double w = appearance.Width;
                double h = appearance.Height;

                // The path is inset by half the line width because a stroke is centred on its
                // path, so it stays inside the box; e.g. width 2 on a 100 wide box runs from x 1
                // to 99.
                ContentStreamBuilder.MoveTo(appearance.Graphics.ContentStream.InternalStream, width / 2, width / 2);
                ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, w - width / 2, width / 2);
                ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, w - width / 2, h - width / 2);
                ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, width / 2, h - width / 2);
                ContentStreamBuilder.ClosePath(appearance.Graphics.ContentStream.InternalStream);

                ContentStreamBuilder.SetStrokeColorSpace(appearance.Graphics.ContentStream.InternalStream, color.ColorSpace.Name);
                // The colour components are copied into the shared doubleBuffer, and the returned
                // count says how many of them the stroke colour operator uses.
                int componentsCount = color.GetComponents(doubleBuffer, 0);
                ContentStreamBuilder.SetStrokeColor(appearance.Graphics.ContentStream.InternalStream, color.ColorSpace, doubleBuffer, 0, componentsCount);

                ContentStreamBuilder.SetLineWidth(appearance.Graphics.ContentStream.InternalStream, width);
                ContentStreamBuilder.StrokePath(appearance.Graphics.ContentStream.InternalStream);
                // The full width is returned on every side, so the clip and text margin start at
                // the outer edge of the stroke.
                top = left = right = bottom = width;
            }

            return new double[] { left, top, right, bottom };
        }

        /// <summary>
        /// Fills the whole appearance box in the given colour; the clip set earlier in
        /// CreateAppearance keeps the fill off the border.
        /// </summary>
        private void FillBackground(PdfAnnotationAppearance appearance, PdfColor color)
        {
            double w = appearance.Width;
            double h = appearance.Height;
            {
                ContentStreamBuilder.MoveTo(appearance.Graphics.ContentStream.InternalStream, 0, 0);
                ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, w, 0);
                ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, w, h);
                ContentStreamBuilder.LineTo(appearance.Graphics.ContentStream.InternalStream, 0, h);
                ContentStreamBuilder.ClosePath(appearance.Graphics.ContentStream.InternalStream);

                ContentStreamBuilder.SetFillColorSpace(appearance.Graphics.ContentStream.InternalStream, color.ColorSpace.Name);
                // As in DrawBorder, doubleBuffer receives the components and the count limits how
                // many are written.
                int componentsCount = color.GetComponents(doubleBuffer, 0);
                ContentStreamBuilder.SetFillColor(appearance.Graphics.ContentStream.InternalStream, color.ColorSpace, doubleBuffer, 0, componentsCount);

                ContentStreamBuilder.FillPath(appearance.Graphics.ContentStream.InternalStream);
            }
        }
    }
}
