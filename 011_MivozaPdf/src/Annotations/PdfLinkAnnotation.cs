/*
 * Wraps a PDF link annotation dictionary. Its action, destination, highlight mode, border color
 * and border width are exposed as properties that read from and write to that COS dictionary.
 * Action and destination exclude each other: setting either one to a non-null value clears the
 * other in both the field and the dictionary. The internal constructor parses an existing
 * dictionary and picks the destination type from the form of its Dest entry. The border and
 * rectangle setters rebuild the normal appearance stream, which reads Rectangle, Rotation,
 * BorderWidth and BorderColor, so the stored appearance reflects whatever those hold at that
 * moment.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Destinations;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

#pragma warning disable 1591

namespace Mivoza.Pdf.Annotations
{
    public class PdfLinkAnnotation : PdfAnnotation
    {
        #region Private Fields

        /// <summary>
        /// Kept in step with the /A entry by the Action setter, and set to null when a destination
        /// is assigned.
        /// </summary>
        PdfAction action;
        PdfDestination destination;

        #endregion

        #region Constructors and Destructor

        /// <summary>
        /// Creates a fresh link with invert highlighting and a 1x1 rectangle at the origin as its
        /// starting /Rect.
        /// </summary>
        public PdfLinkAnnotation()
        {
            CosDict[PdfNames.Subtype] = PdfNames.Link;
            CosDict[PdfNames.H] = PdfNames.I;
            CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            annotationType = PdfAnnotationType.Link;
        }

        /// <summary>
        /// Reads /A and /Dest independently, so a dictionary that carries both leaves both the
        /// action and destination fields set.
        /// </summary>
        internal PdfLinkAnnotation(PdfCosDictionary logID) : base(logID)
        {
            PdfCosDictionary actionDict = CosDict[PdfNames.A] as PdfCosDictionary;

            if (actionDict != null)
            {
                action = PdfAction.CreateAction(actionDict);
            }

            PdfCosArray destArray = CosDict[PdfNames.Dest] as PdfCosArray;

            if (destArray != null)
            {
                // A leading number selects a page-number destination; any other first element
                // gives a PdfPageDirectDestination built from the same array.
                if (destArray[0] is PdfCosNumber)
                {
                    destination = new PdfPageNumberDestination(destArray);
                }
                else
                {
                    destination = new PdfPageDirectDestination(destArray);
                }
            }
            else
            {
                // A string or a name in /Dest both become a PdfNamedDestination, with the COS
                // value stored in CleanWindow.
                PdfCosString destStr = CosDict[PdfNames.Dest] as PdfCosString;

                if (destStr != null)
                {
                    destination = new PdfNamedDestination();
                    (destination as PdfNamedDestination).CleanWindow = destStr;
                }
                else
                {
                    PdfCosName destName = CosDict[PdfNames.Dest] as PdfCosName;

                    if (destName != null)
                    {
                        destination = new PdfNamedDestination();
                        (destination as PdfNamedDestination).CleanWindow = destName;
                    }
                }
            }

            annotationType = PdfAnnotationType.Link;
        }

        #endregion

        #region Public Properties

        public PdfAction Action
        {
            get
            {
                return action;
            }
            set
            {
                // Reference comparison, so assigning the instance already held writes nothing to
                // the dictionary.
                if (action != value)
                {
                    action = value;

                    if (action != null)
                    {
                        CosDict[PdfNames.A] = action.CosAction;
                        // Removing /Dest keeps a single link target in the dictionary; assigning
                        // null only removes /A and leaves any destination alone.
                        CosDict[PdfNames.Dest] = null;
                        destination = null;
                    }
                    else
                    {
                        CosDict[PdfNames.A] = null;
                    }
                }
            }
        }

        public PdfDestination Destination
        {
            get
            {
                return destination;
            }
            set
            {
                if (destination != value)
                {
                    destination = value;

                    if (destination == null)
                    {
                        CosDict[PdfNames.Dest] = null;
                    }
                    else
                    {
                        CosDict[PdfNames.Dest] = destination.CosDestination;
                        // Mirrors the Action setter: a non-null destination drops /A and the
                        // cached action.
                        CosDict[PdfNames.A] = null;
                        action = null;
                    }
                }
            }
        }

        public PdfLinkAnnotationHighlightStyle HighlightStyle
        {
            get
            {
                PdfLinkAnnotationHighlightStyle returnValue = PdfLinkAnnotationHighlightStyle.None;

                // A missing /H reads as an empty string, and it, like any value other than I, O or
                // P, falls through to None.
                string style = CosDict.GetKeyValueAsString("/H", "");

                switch (style)
                {
                    case "/I":
                        {
                            returnValue = PdfLinkAnnotationHighlightStyle.Invert;
                            break;
                        }
                    case "/O":
                        {
                            returnValue = PdfLinkAnnotationHighlightStyle.Outline;
                            break;
                        }
                    case "/P":
                        {
                            returnValue = PdfLinkAnnotationHighlightStyle.Push;
                            break;
                        }
                }

                return returnValue;
            }
            set
            {
                // Writes a slash plus the first letter of the enum name, so Outline gives "/O" and
                // Push gives "/P".
                CosDict[PdfNames.H] = new PdfCosName("/" + value.ToString().Substring(0, 1));
            }
        }

        public PdfColor BorderColor
        {
            get
            {
                PdfColor returnValue = null;

                PdfCosArray cArray = CosDict[PdfNames.C] as PdfCosArray;

                if (cArray != null)
                {
                    // The component count picks the color type: 1 gives gray, 3 gives RGB, 4 gives
                    // CMYK, and any other length returns null.
                    double[] c = cArray.ReadArrayData();

                    switch (c.Length)
                    {
                        case 1:
                            {
                                returnValue = new PdfGrayColor(c[0]);
                                break;
                            }
                        case 3:
                            {
                                // Scales each 0..1 component to a byte with rounding, so 0.5
                                // becomes (Byte)(127.5 + 0.5) = 128.
                                returnValue = new PdfRgbColor((Byte)(255 * c[0] + 0.5), (Byte)(255 * c[1] + 0.5), (Byte)(255 * c[2] + 0.5));
                                break;
                            }
                        case 4:
                            {
                                returnValue = new PdfCmykColor(c[0], c[1], c[2], c[3]);
                                break;
                            }
                    }
                }

                return returnValue;
            }
            set
            {
                if (value != null)
                {
                    // Unsupported color spaces throw before /C is touched.
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                    {
                        throw new ArgumentOutOfRangeException("BorderColor", "BorderColor must be Gray, RGB or CMYK.");
                    }

                    double[] c = value.Components;
                    CosDict[PdfNames.C] = new PdfCosArray(c);
                }
                else
                {
                    CosDict[PdfNames.C] = null;
                }

                // Runs on every assignment, including a null or an unchanged color.
                CreateAppearance();
            }
        }

        public double BorderWidth
        {
            get
            {
                // Defaults to 1.0 when /BS is absent or has no /W entry.
                double returnValue = 1.0;

                PdfCosDictionary bs = CosDict[PdfNames.BS] as PdfCosDictionary;

                if (bs != null)
                {
                    returnValue = bs.GetKeyValueAsNumber("/W", 1.0);
                }

                return returnValue;
            }
            set
            {
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("BorderWidth");
                }

                // Compares against the effective width, so setting 1.0 on a link without /BS
                // creates no dictionary and no new appearance.
                if (value != BorderWidth)
                {
                    PdfCosDictionary bs = CosDict[PdfNames.BS] as PdfCosDictionary;

                    if (bs == null)
                    {
                        bs = new PdfCosDictionary();
                        CosDict[PdfNames.BS] = bs;
                        // A newly created border style dictionary also gets its /S entry set to
                        // the name S.
                        bs[PdfNames.S] = PdfNames.S;
                    }

                    bs[PdfNames.W] = new PdfCosNumber(value);

                    CreateAppearance();
                }
            }
        }

        #endregion

        #region Internal Properties

        internal override PdfStandardRectangle Rectangle
        {
            get
            {
                return base.Rectangle;
            }
            set
            {
                base.Rectangle = value;
                // BBox and Matrix depend on the rectangle's size, so the appearance is rebuilt
                // after the base rectangle is stored.
                CreateAppearance();
            }
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// Builds a Form XObject whose size follows the rectangle and Rotation, strokes the border
        /// into it when one applies, compresses it and installs it as the only normal appearance.
        /// </summary>
        internal override void CreateAppearance()
        {
            PdfCosStream appearanceN = new PdfCosStream();

            appearanceN[PdfNames.Type] = PdfNames.XObject;
            appearanceN[PdfNames.Subtype] = PdfNames.Form;
            appearanceN[PdfNames.FormType] = new PdfCosNumber(1.0);

            PdfCosArray procSet = new PdfCosArray();
            procSet.Add(PdfNames.PDF);

            PdfCosDictionary resources = new PdfCosDictionary();
            resources[PdfNames.ProcSet] = procSet;

            appearanceN[PdfNames.Resources] = resources;

            PdfStandardRectangle rect = Rectangle;

            double width = rect.Width;
            double height = rect.Height;

            int rotation = Rotation;

            // For quarter turns the box is swapped, so a 200x50 rectangle at rotation 90 gets BBox
            // 0 0 50 200.
            if (rotation == 90 || rotation == -90 || rotation == 270 || rotation == -270)
            {
                width = rect.Height;
                height = rect.Width;
            }

            double[] bbox = new double[] { 0, 0, width, height };

            appearanceN[PdfNames.BBox] = new PdfCosArray(bbox);

            // The matrix comes from the box and the rotation angle and is stored with the form so
            // the drawing lines up with the page rectangle.
            double[] matrix = ContentStreamBuilder.BoxRotationMatrix(bbox, rotation);

            appearanceN[PdfNames.Matrix] = new PdfCosArray(matrix);

            appearanceN.InternalStream = new PdfBlockStream();

            double borderWidth = BorderWidth;

            // Without a color or with zero width, the stream stays empty, yet an appearance is
            // still installed.
            if (BorderColor != null && borderWidth > 0)
            {
                // The returned component count tells WriteDeviceColor how many values from
                // doubleBuffer to emit.
                int op = BorderColor.GetComponents(doubleBuffer, 0);
                PdfSyntaxWriter.WriteDeviceColor(appearanceN.InternalStream, doubleBuffer, 0, op, true);

                PdfSyntaxWriter.WriteReals(appearanceN.InternalStream, borderWidth);
                PdfSyntaxWriter.WriteText(appearanceN.InternalStream, "w\n");

                // Insets by half the width because a stroke is centered on its path; width 100,
                // height 20 and border 2 give "1 1 98 18 re", which keeps the full line inside the
                // box.
                PdfSyntaxWriter.WriteReals(appearanceN.InternalStream, borderWidth / 2, borderWidth / 2, width - borderWidth, height - borderWidth);
                PdfSyntaxWriter.WriteText(appearanceN.InternalStream, "re S\n");
            }

            // Compression happens after all content is written, and /Filter is set to match the
            // encoded data.
            appearanceN.InternalStream = StreamFilters.FlateEncode(appearanceN.InternalStream);

            appearanceN[PdfNames.Filter] = PdfNames.FlateDecode;

            PdfCosDictionary appearanceDict = new PdfCosDictionary();
            appearanceDict[PdfNames.N] = appearanceN;

            // Replaces any existing /AP entry, so earlier down or rollover appearances are
            // discarded.
            CosDict[PdfNames.AP] = appearanceDict;

            // The cached appearance object wraps the same stream now stored under /AP /N.
            appearance = new PdfAnnotationAppearance(appearanceN);
        }

        #endregion
    }
}
