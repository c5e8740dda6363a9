/*
 * Exposes a PDF ink annotation, a set of freehand paths, by reading and writing entries of its
 * underlying annotation dictionary and rebuilding its appearance stream after each change. Paths
 * are stored in InkList as one flat number array per path, holding alternating x and y page
 * coordinates. The Points property converts those pairs to and from visual coordinates through the
 * owning page, so the annotation must be on a page before points can be set. Each setter for
 * Points, InkColor or InkWidth ends by calling CreateAppearance. That method draws every stored
 * path into a flate-encoded form stream, offset by the rectangle's lower-left corner, and installs
 * it under AP.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Represents a squiggly-line annotation that consist of one or more paths, a "scribble" meant to approximate
    /// the appearance of a freehand drawing made with a pen.
    /// </summary>
    public class PdfInkAnnotation : PdfMarkupAnnotation
    {
        /// <summary>
        /// Initilizes PdfInkAnnotation.
        /// </summary>
        public PdfInkAnnotation()
        {
            // set required fields.
            CosDict[PdfNames.Subtype] = PdfNames.Ink;
            // A new annotation starts with an empty path list, a placeholder 1 by 1 rectangle and
            // a red RGB color array, so the dictionary is complete before any points are set.
            CosDict[PdfNames.InkList] = new PdfCosArray();
            CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            CosDict[PdfNames.C] = new PdfCosArray(new double[] { 1, 0, 0 });
            annotationType = PdfAnnotationType.Ink;
        }

        /// <summary>
        /// Initilizes PdfInkAnnotation from existing PDF document.
        /// </summary>
        /// <param name="annotDictionary">Annotation dictionary.</param>
        internal PdfInkAnnotation(PdfCosDictionary annotDictionary) : base(annotDictionary)
        {
            // The loaded dictionary is kept as it is; only the annotation type is set, and no
            // appearance is rebuilt here.
            annotationType = PdfAnnotationType.Ink;
        }

        /// <summary>
        /// Gets or sets array of PdfPoints that represents ink path.
        /// </summary>
        public PdfPoint[][] Points
        {
            get
            {
                // Stays null when InkList is missing, is not an array or is empty, so callers must
                // handle a null result rather than an empty array.
                PdfPoint[][] points = null;
                PdfCosArray inkList = CosDict[PdfNames.InkList] as PdfCosArray;
                if (inkList != null && inkList.Length > 0)
                {
                    points = new PdfPoint[inkList.Length][];
                    for (int i = 0; i < points.Length; i++)
                    {
                        // An entry that is not an array leaves a null slot at that index instead
                        // of being skipped, so outer indexes still match InkList.
                        PdfCosArray inkPath = inkList[i] as PdfCosArray;
                        if (inkPath != null)
                        {
                            // Integer division drops an unpaired trailing number: a path holding 5
                            // numbers yields 2 points.
                            points[i] = new PdfPoint[inkPath.Length/2];
                            for (int j = 0; j < points[i].Length; j++)
                            {
                                double pointX = inkPath.GetElementAsNumber(2*j);
                                double pointY = inkPath.GetElementAsNumber((2*j) + 1);
                                // Without a page there is nothing to convert against, so the
                                // stored page coordinates are returned unchanged.
                                if (Page != null)
                                    points[i][j] = PageHelper.PageToVisual(new PdfPoint(pointX, pointY), Page);
                                else
                                    points[i][j] = new PdfPoint(pointX, pointY);
                            }
                        }
                    }
                }
                return points;
            }
            set
            {
                // The page is needed to convert each visual point into page coordinates before
                // storing it.
                if (Page == null)
                    throw new ArgumentException("You must add the annotation to a page before setting the Points property.");

                if (value == null)
                {
                    // A null value removes the ink list entirely and redraws the appearance
                    // without its paths.
                    CosDict[PdfNames.InkList] = null;
                    CreateAppearance();
                    return;
                }

                // The bounds start at extreme values so the first stored point replaces all four
                // of them.
                double minX = 999999;
                double minY = 999999;
                double maxX = -999999;
                double maxY = -999999;
                bool pathExists = false;

                PdfCosArray pdfInkList = new PdfCosArray();
                // The old path list is replaced before the loop, so any paths from an earlier call
                // are discarded.
                CosDict[PdfNames.InkList] = pdfInkList;

                for (int i = 0; i < value.Length; i++)
                {
                    // Null or empty paths are skipped entirely, so the getter can later return
                    // fewer paths than were set.
                    if (value[i] != null && value[i].Length > 0)
                    {
                        PdfCosArray pdfInkPath = new PdfCosArray();

                        for (int j = 0; j < value[i].Length; j++)
                        {
                            // Null points are skipped, but the path array is still added; a path
                            // made only of null points is stored as an empty array.
                            if (value[i][j] != null)
                            {
                                PdfPoint p = PageHelper.VisualToPage(value[i][j], Page);

                                pdfInkPath.Add(new PdfCosNumber(p.X)); // pointX
                                pdfInkPath.Add(new PdfCosNumber(p.Y)); // pointY
                                if (p.X < minX)
                                    minX = p.X;
                                if (p.X > maxX)
                                    maxX = p.X;
                                if (p.Y < minY)
                                    minY = p.Y;
                                if (p.Y > maxY)
                                    maxY = p.Y;
                                pathExists = true;
                            }
                        }

                        pdfInkList.Add(pdfInkPath);
                    }
                }
                // The rectangle is the point bounds padded by 25 on every side; points at (10,20)
                // and (40,5) give [-15, -20, 65, 45]. When no point was stored, the previous
                // rectangle is kept.
                if (pathExists)
                    CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { minX - 25, minY - 25, maxX + 25, maxY + 25 }); // Just in case if we have a "thick" pen lets make rectangle a little bit larger.

                CreateAppearance();
            }
        }

        /// <summary>
        /// Gets or sets the color for the annotation.
        /// </summary>
        public PdfColor InkColor
        {
            get
            {
                PdfColor color = null;
                PdfCosArray inkColor = CosDict[PdfNames.C] as PdfCosArray;
                if (inkColor != null)
                {
                    double[] colorValues = inkColor.ReadArrayData();
                    // Only 1, 3 or 4 components map to a color; any other count, including an
                    // empty array, returns null.
                    switch (colorValues.Length)
                    {
                        case 1:
                            color = new PdfGrayColor(colorValues[0]);
                            break;
                        case 3:
                            // Each RGB component from 0 to 1 is scaled to a byte and rounded, so
                            // 0.5 becomes 255*0.5+0.5 = 128.
                            color = new PdfRgbColor((byte)(255*colorValues[0] + 0.5), (byte)(255*colorValues[1] + 0.5),
                                                    (byte)(255*colorValues[2] + 0.5));
                            break;
                        case 4:
                            color = new PdfCmykColor(colorValues[0], colorValues[1], colorValues[2], colorValues[3]);
                            break;
                    }
                }
                return color;
            }
            set
            {
                if (value != null)
                {
                    // Only these three color spaces can be written as a plain component array.
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray &&
                        value.ColorSpace.Type != PdfColorSpaceType.Rgb &&
                        value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                        throw new ArgumentOutOfRangeException(nameof(InkColor), "InkColor must be Gray, RGB or CMYK.");

                    double[] colorValues = value.Components;
                    CosDict[PdfNames.C] = new PdfCosArray(colorValues);
                }
                else
                    CosDict[PdfNames.C] = null;
                CreateAppearance();
            }
        }

        /// <summary>
        /// Gets or sets the border width.
        /// </summary>
        public double InkWidth
        {
            get
            {
                // When no border style dictionary exists, the width defaults to 1.
                double width = 1;
                PdfCosDictionary borderStyle = CosDict[PdfNames.BS] as PdfCosDictionary;
                if (borderStyle != null)
                    width = borderStyle.GetKeyValueAsNumber("/W", 1);
                return width;
            }
            set
            {
                if (value < 0)
                    throw new ArgumentOutOfRangeException("BorderWidth");

                // Setting the current width again skips both the write and the appearance rebuild.
                if (value != InkWidth)
                {
                    PdfCosDictionary borderStyle = CosDict[PdfNames.BS] as PdfCosDictionary;
                    if (borderStyle != null)
                        borderStyle[PdfNames.W] = new PdfCosNumber(value);
                    else
                    {
                        // When the annotation has no border style yet, a new dictionary is created
                        // and attached before the width is stored in it.
                        borderStyle = new PdfCosDictionary();
                        CosDict[PdfNames.BS] = borderStyle;
                        borderStyle[PdfNames.S] = PdfNames.S;
                        borderStyle[PdfNames.W] = new PdfCosNumber(value);
                    }
                    CreateAppearance();
                }
            }
        }

        /// <summary>
        /// Overridden.
        /// </summary>
        public override PdfVisualRectangle VisualRectangle
        {
            get
            {
                return base.VisualRectangle;
            }
            set
            {
                // The rectangle is derived from the points by the Points setter, so it cannot be
                // assigned directly.
                throw new InvalidOperationException("VisualRectangle property cannot be set for ink annotations, use the Points property instead.");
            }
        }

        /// <summary>
        /// Predefines appearance of the annotation. Can be called multiple times to update annotation appearance.
        /// </summary>
        internal override void CreateAppearance()
        {
            // create template.
            PdfCosStream appearanceStub = new PdfCosStream();
            appearanceStub[PdfNames.Type] = PdfNames.XObject;
            appearanceStub[PdfNames.Subtype] = PdfNames.Form;
            appearanceStub[PdfNames.FormType] = new PdfCosNumber(1);
            PdfCosArray procSet = new PdfCosArray();
            procSet.Add(PdfNames.PDF);

            PdfCosDictionary resources = new PdfCosDictionary();
            resources[PdfNames.ProcSet] = procSet;

            string opacityMarker = "";

            // Only an opacity from 0 up to but not including 1 adds a graphics state; at full
            // opacity the marker stays empty and nothing is written to the stream.
            if (Opacity < 1 && Opacity >= 0)
            {
                PdfCosDictionaryContainer opacityDictionary = new PdfCosDictionaryContainer();
                opacityDictionary[PdfNames.Type] = PdfNames.ExtGState;
                opacityDictionary[PdfNames.CA] = new PdfCosNumber(Opacity);
                opacityDictionary[PdfNames.ca] = new PdfCosNumber(Opacity);
                PdfCosDictionary extGState = new PdfCosDictionary();
                extGState["/Opacity"] = opacityDictionary;
                resources[PdfNames.ExtGState] = extGState;
                // The name Opacity written here must match the key used in the ExtGState resource
                // dictionary above.
                opacityMarker = "/Opacity gs\n";
            }

            appearanceStub[PdfNames.Resources] = resources;
            appearanceStub.InternalStream = new PdfBlockStream();
            PdfSyntaxWriter.WriteText(appearanceStub.InternalStream, opacityMarker);

            // set visible rectangle.
            PdfStandardRectangle rectangle = Rectangle;
            double width = rectangle.Width;
            double height = rectangle.Height;

            int rotation = Rotation;
            // For quarter turns the box width and height are swapped; a 100 by 50 rectangle
            // becomes 50 by 100, giving xScale 100/50 = 2 and yScale 50/100 = 0.5.
            if (rotation == 90 || rotation == -90 || rotation == 270 || rotation == -270)
            {
                width = rectangle.Height;
                height = rectangle.Width;
                double xScale = (double) rectangle.Width/width;
                double yScale = (double) rectangle.Height/height;
                PdfSyntaxWriter.WriteReals(appearanceStub.InternalStream, yScale, 0, 0, xScale);
                PdfSyntaxWriter.WriteText(appearanceStub.InternalStream, "0 0 cm\n");
            }
            double[] box = {0, 0, width, height};
            appearanceStub[PdfNames.BBox] = new PdfCosArray(box);

            // The rotation is applied through the form's Matrix entry, so the drawing itself stays
            // in unrotated box space.
            double[] matrix = ContentStreamBuilder.BoxRotationMatrix(box, rotation);
            appearanceStub[PdfNames.Matrix] = new PdfCosArray(matrix);

            // Create template.

            double inkWidth = InkWidth;
            // With no color or a zero width nothing is stroked, and the form holds at most the
            // opacity setting.
            if (InkColor != null && inkWidth > 0)
            {                
                int colorOperation = InkColor.GetComponents(doubleBuffer, 0);
                PdfSyntaxWriter.WriteDeviceColor(appearanceStub.InternalStream, doubleBuffer, 0, colorOperation, true);
                PdfSyntaxWriter.WriteReals(appearanceStub.InternalStream, inkWidth);
                PdfSyntaxWriter.WriteText(appearanceStub.InternalStream, "w\n");

                // The paths are read back from the dictionary rather than from Points, so they are
                // already in page coordinates.
                PdfCosArray pdfInkList = CosDict[PdfNames.InkList] as PdfCosArray;
                if (pdfInkList != null)
                {
                    for (int i = 0; i < pdfInkList.Length; i++)
                    {
                        PdfCosArray pdfPath = pdfInkList[i] as PdfCosArray;
                        if (pdfPath != null && pdfPath.Length > 0)
                        {
                            double[] path = pdfPath.ReadArrayData();
                            if (path.Length > 1)
                            {
                                // Subtracting the rectangle's lower-left corner moves each point
                                // into the box, which starts at 0,0; with LLX -15, an x of 10
                                // becomes 25.
                                double pointX = path[0] - rectangle.LLX;
                                double pointY = path[1] - rectangle.LLY;
                                PdfSyntaxWriter.WriteReals(appearanceStub.InternalStream, pointX, pointY);
                                PdfSyntaxWriter.WriteText(appearanceStub.InternalStream, "m\n");
                            }
                            // Points after the first extend the same subpath with line segments.
                            for (int j = 2; j < path.Length; j += 2)
                            {
                                double pointX = path[j] - rectangle.LLX;
                                double pointY = path[j + 1] - rectangle.LLY;
                                PdfSyntaxWriter.WriteReals(appearanceStub.InternalStream, pointX, pointY);
                                PdfSyntaxWriter.WriteText(appearanceStub.InternalStream, "l\n");
                            }
                            // A path with a single point gets a move but no stroke, so nothing is
                            // drawn for it.
                            if (path.Length > 3) // if we have more then one point in this path draw it.
                                PdfSyntaxWriter.WriteText(appearanceStub.InternalStream, "S\n");
                        }
                    }
                }
            }

            // The filter entry is set together with the encoded data so readers know to decompress
            // the content.
            appearanceStub.InternalStream = StreamFilters.FlateEncode(appearanceStub.InternalStream);
            appearanceStub[PdfNames.Filter] = PdfNames.FlateDecode;
            PdfCosDictionary apearance = new PdfCosDictionary();
            apearance[PdfNames.N] = appearanceStub;
            // Any existing appearance dictionary is replaced, and the cached appearance object is
            // refreshed to match it.
            CosDict[PdfNames.AP] = apearance;
            appearance = new PdfAnnotationAppearance(appearanceStub);
        }
    }
}
