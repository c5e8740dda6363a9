/*
 * Builds a circle (ellipse) markup annotation and regenerates its normal appearance stream
 * whenever a property that affects drawing changes. Interior color lives in /IC, border color in
 * /C and border width in /BS /W. The setters write those entries and then call CreateAppearance,
 * which reads them back through the getters. CreateAppearance draws an ellipse inside the
 * annotation rectangle with four cubic Bézier curves and chooses a paint operator from which of
 * border and interior are present. It then applies opacity through an ExtGState, Flate-compresses
 * the stream and stores it under /AP /N.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;
using CultureInfo = System.Globalization.CultureInfo;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Represents circle annotation (ellipse as suggested by PDF Specification).
    /// </summary>
    public class PdfCircleAnnotation : PdfMarkupAnnotation
    {
        /// <summary>
        /// Paint operators indexed by CreateAppearance: 2 is added when a border is drawn and 1
        /// when an interior is filled, so index 3 ("B") fills and strokes, 2 ("S") strokes only, 1
        /// ("f") fills only and 0 writes no operator.
        /// </summary>
        static string[] operators = new string[]
        {
            "",//none border, none interior
            "f",//none border, interior
            "S",//border, none interior
            "B"//border, interior
        };

        /// <summary>
        /// Create circle annotation.
        /// </summary>
        /// <returns>PdfCircleAnnotation instance.</returns>
        public PdfCircleAnnotation()
        {
            // New annotations start with a 1-by-1 rectangle at the origin and an RGB red border
            // (/C 1 0 0), and get an appearance at once; the base constructor has already set
            // /CreationDate and /Subj.
            CosDict[PdfNames.Subtype] = PdfNames.Circle;
            CosDict[PdfNames.Rect] = new PdfCosArray(new double[4] { 0, 0, 1, 1 });
            CosDict[PdfNames.C] = new PdfCosArray(new double[3] { 1, 0, 0 });
            annotationType = PdfAnnotationType.Circle;
            CreateAppearance();
        }

        /// <summary>
        /// Wraps an existing dictionary; its stored appearance is kept and is rebuilt only when a
        /// drawing property is set.
        /// </summary>
        internal PdfCircleAnnotation(PdfCosDictionary cosDictionary)
            : base(cosDictionary)
        {
            annotationType = PdfAnnotationType.Circle;
        }

        /// <summary>
        /// Gets or sets the circle annotation interior color.
        /// </summary>
        public PdfColor InteriorColor
        {
            get
            {
                PdfColor value = null;
                PdfCosArray interiorColorArray = CosDict[PdfNames.IC] as PdfCosArray;
                if (interiorColorArray != null)
                {
                    // The number of components selects the color type: 1 gray, 3 RGB, 4 CMYK; any
                    // other length yields null. RGB components in 0..1 are scaled to bytes with
                    // rounding, e.g. 0.5 gives 255*0.5+0.5 = 128.0 and so 128, and 1.0 gives 255.
                    double[] interiorColorVector = interiorColorArray.ReadArrayData();
                    switch (interiorColorVector.Length)
                    {
                        case 1:
                            value = new PdfGrayColor(interiorColorVector[0]);
                            break;
                        case 3:
                            value = new PdfRgbColor((byte)(255.0 * interiorColorVector[0] + 0.5), (byte)(255.0 * interiorColorVector[1] + 0.5), (byte)(255.0 * interiorColorVector[2] + 0.5));
                            break;
                        case 4:
                            value = new PdfCmykColor(interiorColorVector[0], interiorColorVector[1], interiorColorVector[2], interiorColorVector[3]);
                            break;
                    }
                }
                return value;
            }
            set
            {
                // Nothing is written or redrawn when the comparison reports no change. Colors
                // outside Gray, RGB and CMYK throw; null removes /IC so the ellipse is not filled.
                if (InteriorColor != value)
                {
                    if (value != null)
                    {
                        if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                        {
                            throw new ArgumentOutOfRangeException("InteriorColor", "InteriorColor must be Gray, RGB or CMYK.");
                        }
                        PdfCosArray interiorColorArray = new PdfCosArray(value.Components);
                        CosDict[PdfNames.IC] = interiorColorArray;
                    }
                    else
                    {
                        CosDict[PdfNames.IC] = null;
                    }
                    CreateAppearance();
                }
            }
        }

        /// <summary>
        /// Gets or sets border color.
        /// </summary>
        public PdfColor BorderColor
        {
            get
            {
                PdfColor value = null;
                PdfCosArray cColorArray = CosDict[PdfNames.C] as PdfCosArray;
                if (cColorArray != null)
                {
                    double[] cColorVector = cColorArray.ReadArrayData();
                    switch (cColorVector.Length)
                    {
                        case 1:
                            value = new PdfGrayColor(cColorVector[0]);
                            break;
                        case 3:
                            value = new PdfRgbColor((byte)(255.0 * cColorVector[0] + 0.5), (byte)(255.0 * cColorVector[1] + 0.5), (byte)(255.0 * cColorVector[2] + 0.5));
                            break;
                        case 4:
                            value = new PdfCmykColor(cColorVector[0], cColorVector[1], cColorVector[2], cColorVector[3]);
                            break;
                    }
                }
                return value;
            }
            set
            {
                // Unlike InteriorColor, this setter has no change check and always regenerates the
                // appearance. Null removes /C, which turns off stroking in CreateAppearance.
                if (value != null)
                {
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                    {
                        throw new ArgumentOutOfRangeException("BorderColor", "BorderColor must be Gray, RGB or CMYK.");
                    }
                    PdfCosArray cColorArray = new PdfCosArray(value.Components);
                    CosDict[PdfNames.C] = cColorArray;
                }
                else
                {
                    CosDict[PdfNames.C] = null;
                }
                CreateAppearance();
            }
        }

        /// <summary>
        /// Get or set border width, must be greater or equal to zero.
        /// </summary>
        public double BorderWidth
        {
            get
            {
                // Width defaults to 1 when there is no /BS dictionary or it has no /W entry.
                double width = 1;
                PdfCosDictionary borderStyleDictionary = CosDict[PdfNames.BS] as PdfCosDictionary;
                if (borderStyleDictionary != null)
                {
                    width = borderStyleDictionary.GetKeyValueAsNumber("/W", 1);
                }
                return width;
            }
            set
            {
                // Negative widths throw; zero is allowed and makes CreateAppearance omit the
                // stroke color, the w operator and the stroke.
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("BorderWidth");
                }
                if (value != BorderWidth)
                {
                    PdfCosDictionary borderStyleDictionary = CosDict[PdfNames.BS] as PdfCosDictionary;
                    if (borderStyleDictionary == null)
                    {
                        // A missing /BS dictionary is created with an /S entry before /W is
                        // written into it.
                        borderStyleDictionary = new PdfCosDictionary();
                        CosDict[PdfNames.BS] = borderStyleDictionary;
                        borderStyleDictionary[PdfNames.S] = PdfNames.S;
                    }
                    borderStyleDictionary[PdfNames.W] = new PdfCosNumber(value);
                    CreateAppearance();
                }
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
                // Changing the rectangle changes the bounding box and ellipse size, so the
                // appearance is rebuilt right after the base setter runs.
                base.Rectangle = value;
                CreateAppearance();
            }
        }

        internal override void CreateAppearance()
        {
            PdfCosStream appearanceStream = new PdfCosStream();

            appearanceStream[PdfNames.Type] = PdfNames.XObject;
            appearanceStream[PdfNames.Subtype] = PdfNames.Form;
            appearanceStream[PdfNames.FormType] = new PdfCosNumber(1);

            PdfCosArray procSetArray = new PdfCosArray();
            procSetArray.Add(PdfNames.PDF);

            PdfCosDictionary resourcesDictionary = new PdfCosDictionary();
            resourcesDictionary[PdfNames.ProcSet] = procSetArray;

            // The Opacity getter clamps to 0..1, so any value below 1 adds an ExtGState resource
            // named /Opacity that sets both stroke (CA) and fill (ca) alpha, and the stream begins
            // with the gs operator selecting it; at full opacity no ExtGState is written.
            string preSetProc = "";
            if (Opacity < 1 && Opacity >= 0)
            {
                PdfCosDictionaryContainer extGStateDictionary = new PdfCosDictionaryContainer();
                extGStateDictionary[PdfNames.Type] = PdfNames.ExtGState;
                extGStateDictionary[PdfNames.CA] = new PdfCosNumber(Opacity);
                extGStateDictionary[PdfNames.ca] = new PdfCosNumber(Opacity);
                PdfCosDictionary extGStateResources = new PdfCosDictionary();
                extGStateResources["/Opacity"] = extGStateDictionary;
                resourcesDictionary[PdfNames.ExtGState] = extGStateResources;
                preSetProc = "/Opacity gs\r\n";
            }
            appearanceStream[PdfNames.Resources] = resourcesDictionary;

            PdfStandardRectangle sr = Rectangle;

            double boundingBoxWidth = sr.Width;
            double boundingBoxHeight = sr.Height;
            int rotation = Rotation;
            // For quarter-turn rotations width and height swap: a 100 by 50 rectangle with
            // Rotation 90 gets BBox 0 0 50 100, and the Matrix is computed by BoxRotationMatrix
            // from that box and the rotation.
            if (rotation == 90 || rotation == -90 || rotation == 270 || rotation == -270)
            {
                boundingBoxWidth = sr.Height;
                boundingBoxHeight = sr.Width;
            }

            double[] boundingBoxValues = new double[4] { 0, 0, boundingBoxWidth, boundingBoxHeight };
            appearanceStream[PdfNames.BBox] = new PdfCosArray(boundingBoxValues);

            double[] matrixVector = ContentStreamBuilder.BoxRotationMatrix(boundingBoxValues, rotation);
            appearanceStream[PdfNames.Matrix] = new PdfCosArray(matrixVector);

            appearanceStream.InternalStream = new PdfBlockStream();
            PdfStream contentStream = appearanceStream.InternalStream;
            PdfSyntaxWriter.WriteText(contentStream, preSetProc);

            double borderWidth = BorderWidth;

            // The border color is set only when the border is visible (color present and width
            // above zero). doubleBuffer is reused for both colors, filled from offset 0 with the
            // returned component count. The last WriteDeviceColor argument is true for the border
            // and false for the interior.
            int operatorIndex = 0;
            if (BorderColor != null && borderWidth > 0)
            {
                int borderColorLength = BorderColor.GetComponents(doubleBuffer, 0);
                PdfSyntaxWriter.WriteDeviceColor(contentStream, doubleBuffer, 0, borderColorLength, true);
                operatorIndex = 2;
            }

            if (InteriorColor != null)
            {
                int interiorColorLength = InteriorColor.GetComponents(doubleBuffer, 0);
                PdfSyntaxWriter.WriteDeviceColor(contentStream, doubleBuffer, 0, interiorColorLength, false);
                operatorIndex++;
            }

            if (borderWidth > 0)
            {
                PdfSyntaxWriter.WriteReals(contentStream, borderWidth);
                PdfSyntaxWriter.WriteText(contentStream, "w\n");
            }

            // b scales each half-axis to place the Bézier control points of every quarter arc.
            double b = 0.552299976348877;

            // c,d is the box centre and e,f the horizontal and vertical radii, pulled in by half
            // the border width and one more unit so the stroke stays inside the box. Example: 100
            // by 50 with width 1 gives c=50, d=25, e=48.5, f=23.5.
            double c = boundingBoxWidth / 2;
            double d = boundingBoxHeight / 2;
            double e = (boundingBoxWidth - borderWidth) / 2 - 1;
            double f = (boundingBoxHeight - borderWidth) / 2 - 1;

            // The path starts at the rightmost point (c+e, d) and the four curves run through the
            // top (c, d+f), the left, the bottom and back to the start, each ending where the next
            // begins.
            PdfSyntaxWriter.WriteReals(contentStream, c + e, d);
            PdfSyntaxWriter.WriteText(contentStream, "m\n");
            PdfSyntaxWriter.WriteReals(contentStream, c + e, d + f * b, c + e * b, d + f, c, d + f);
            PdfSyntaxWriter.WriteText(contentStream, "c\n");
            PdfSyntaxWriter.WriteReals(contentStream, c - e * b, d + f, c - e, d + f * b, c - e, d);
            PdfSyntaxWriter.WriteText(contentStream, "c\n");
            PdfSyntaxWriter.WriteReals(contentStream, c - e, d - f * b, c - e * b, d - f, c, d - f);
            PdfSyntaxWriter.WriteText(contentStream, "c\n");
            PdfSyntaxWriter.WriteReals(contentStream, c + e * b, d - f, c + e, d - f * b, c + e, d);
            PdfSyntaxWriter.WriteText(contentStream, "c\n");
            // Ends the path with the chosen paint operator; with index 0 the operator text is
            // empty and only the newline is written.
            PdfSyntaxWriter.WriteText(contentStream, operators[operatorIndex] + "\n");

            // Compression happens after all writes, replacing the internal stream with its
            // Flate-encoded form and declaring /FlateDecode to match.
            appearanceStream.InternalStream = StreamFilters.FlateEncode(appearanceStream.InternalStream);
            appearanceStream[PdfNames.Filter] = PdfNames.FlateDecode;

            // A fresh /AP dictionary holding only the normal (/N) appearance replaces any previous
            // one, and the appearance field is updated to wrap the same stream.
            PdfCosDictionary appearanceDictionary = new PdfCosDictionary();
            appearanceDictionary[PdfNames.N] = appearanceStream;
            CosDict[PdfNames.AP] = appearanceDictionary;
            appearance = new PdfAnnotationAppearance(appearanceStream);
        }
    }
}
