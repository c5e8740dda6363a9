/*
 * Models a PDF redaction annotation on top of a COS dictionary. Each setter writes its entry (IC,
 * C, BS/W, RO, rectangle) and then calls CreateAppearance, so the stored appearance streams always
 * follow the current values. CreateAppearance builds the normal appearance as a stroked border
 * rectangle. It asks CreateOverlayStream for a second form that fills the whole box or draws the
 * RO overlay form, and both the rollover and down states reference that one overlay stream. Both
 * forms swap width and height for quarter-turn rotations and carry a matching rotation matrix.
 */
namespace Mivoza.Pdf.Annotations
{
    using Core;
    using Core.Cos;
    using Graphics;
    using Pcl;
    public class PdfRedactionAnnotation : PdfMarkupAnnotation
    {
        /// <summary>
        /// Wrapper for the RO stream. It is set from the dictionary when parsing or through
        /// OverlayAppearance, and CreateOverlayStream reads it to decide between drawing this form
        /// and filling a plain rectangle.
        /// </summary>
        private PdfFormXObject overlayAppearance;
        /// <summary>
        /// A new annotation starts with a 1x1 rectangle and three-component zero arrays for both C
        /// and IC, which the getters read back as black RGB. The appearance is built last because
        /// it reads those entries.
        /// </summary>
        public PdfRedactionAnnotation()
        {
            CosDict[PdfNames.Subtype] = PdfNames.Redact;
            CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            CosDict[PdfNames.C] = new PdfCosArray(new double[3]);
            CosDict[PdfNames.IC] = new PdfCosArray(new double[3]);
            annotationType = PdfAnnotationType.Redaction;
            CreateAppearance();
        }
        /// <summary>
        /// Parsing path: the existing appearance streams are kept and not rebuilt here. Only the RO
        /// overlay, if it is a stream, is wrapped so later rebuilds can reuse it.
        /// </summary>
        internal PdfRedactionAnnotation(PdfCosDictionary annotationDictionary)
            : base(annotationDictionary)
        {
            annotationType = PdfAnnotationType.Redaction;
            var overlayStream = annotationDictionary[PdfNames.RO] as PdfCosStream;
            if (overlayStream != null)
            {
                overlayAppearance = new PdfFormXObject(overlayStream);
            }
        }
        /// <summary>
        /// Converts the IC array to 0–255 bytes by scaling and rounding: 0.5 gives 255*0.5+0.5 =
        /// 128. One component is treated as gray and copied to all three channels. Four components
        /// are read as their first three values, not converted from CMYK. Any other count, or a
        /// missing IC array, yields null.
        /// </summary>
        public PdfRgbColor OverlayInteriorColor
        {
            get
            {
                PdfRgbColor result = null;
                var colorArray = CosDict[PdfNames.IC] as PdfCosArray;
                if (colorArray != null)
                {
                    var values = colorArray.ReadArrayData();
                    switch (values.Length)
                    {
                        case 1:
                            result = new PdfRgbColor(
                                (byte)((byte.MaxValue * values[0]) + 0.5),
                                (byte)((byte.MaxValue * values[0]) + 0.5),
                                (byte)((byte.MaxValue * values[0]) + 0.5));
                            break;

                        case 4:
                        case 3:
                            result = new PdfRgbColor(
                                (byte)((byte.MaxValue * values[0]) + 0.5),
                                (byte)((byte.MaxValue * values[1]) + 0.5),
                                (byte)((byte.MaxValue * values[2]) + 0.5));
                            break;
                    }
                }
                return result;
            }
            set
            {
                // The IC array is written and the appearance rebuilt only when the comparison with
                // the current color reports a difference. Null stores null under IC, and the
                // getter then returns null.
                if (OverlayInteriorColor != value)
                {
                    if (value != null)
                    {
                        CosDict[PdfNames.IC] = new PdfCosArray(value.Components);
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
        /// The component count selects the color type: 1 gives a gray color from the raw value, 3
        /// gives RGB bytes rounded as in OverlayInteriorColor, and 4 gives CMYK from the raw
        /// values. Other counts return null.
        /// </summary>
        public PdfColor BorderColor
        {
            get
            {
                PdfColor result = null;
                var colorArray = CosDict[PdfNames.C] as PdfCosArray;
                if (colorArray != null)
                {
                    var values = colorArray.ReadArrayData();
                    switch (values.Length)
                    {
                        case 1:
                        result = new PdfGrayColor(values[0]);
                        break;
                        case 3:
                            result = new PdfRgbColor(
                                (byte)((byte.MaxValue * values[0]) + 0.5),
                                (byte)((byte.MaxValue * values[1]) + 0.5),
                                (byte)((byte.MaxValue * values[2]) + 0.5));
                            break;
                        case 4:
                            result = new PdfCmykColor(values[0], values[1], values[2], values[3]);
                            break;
                    }
                }
                return result;
            }
            set
            {
                // Only gray, RGB and CMYK colors are accepted, because the getter can only rebuild
                // those three from the stored array. Other color spaces throw before anything is
                // written.
                if (value != null)
                {
                    if ((value.ColorSpace.Type == PdfColorSpaceType.Gray) ||
                        (value.ColorSpace.Type == PdfColorSpaceType.Rgb) ||
                        (value.ColorSpace.Type == PdfColorSpaceType.Cmyk))
                    {
                        CosDict[PdfNames.C] = new PdfCosArray(value.Components);
                    }
                    else
                    {
                        throw new System.ArgumentOutOfRangeException("BorderColor", "BorderColor must be Gray, RGB or CMYK.");
                    }
                }
                else
                {
                    CosDict[PdfNames.C] = null;
                }
                // Unlike the other setters, this one rebuilds the appearance on every assignment,
                // even when the color is unchanged.
                CreateAppearance();
            }
        }

        /// <summary>
        /// Reads /W from the BS border-style dictionary and defaults to 1 when either the
        /// dictionary or the key is absent.
        /// </summary>
        public double BorderWidth
        {
            get
            {
                double result = 1;
                var borderStyleDictionary = CosDict[PdfNames.BS] as PdfCosDictionary;
                if (borderStyleDictionary != null)
                {
                    result = borderStyleDictionary.GetKeyValueAsNumber("/W", 1);
                }
                return result;
            }
            set
            {
                // Zero is allowed and makes CreateAppearance skip both the line width and the
                // stroke.
                if (value < 0)
                {
                    throw new System.ArgumentOutOfRangeException("BorderWidth");
                }
                if (value != BorderWidth)
                {
                    var borderStyleDictionary = CosDict[PdfNames.BS] as PdfCosDictionary;
                    // A missing BS dictionary is created on demand and given a solid style, so the
                    // width has a dictionary to live in.
                    if (borderStyleDictionary == null)
                    {
                        borderStyleDictionary = new PdfCosDictionary();
                        CosDict[PdfNames.BS] = borderStyleDictionary;
                        borderStyleDictionary[PdfNames.S] = PdfNames.S;  // solid border style is default
                    }
                    borderStyleDictionary[PdfNames.W] = new PdfCosNumber(value);
                    CreateAppearance();
                }
            }
        }
        public PdfFormXObject OverlayAppearance
        {
            get
            {
                return overlayAppearance;
            }
            // The RO entry is updated and the rollover and down appearances are rebuilt to show
            // the new overlay.
            set
            {
                overlayAppearance = value;
                if (overlayAppearance != null)
                {
                    CosDict[PdfNames.RO] = overlayAppearance.ContentStreamContainer;
                }
                else
                {
                    CosDict[PdfNames.RO] = null;
                }
                CreateAppearance();
            }
        }
        
        /// <summary>
        /// The appearance is rebuilt on every rectangle change, since the bounding box, the
        /// rotation swap and the border inset all come from the rectangle size.
        /// </summary>
        internal override PdfStandardRectangle Rectangle
        {
            get
            {
                return base.Rectangle;
            }
            set
            {
                base.Rectangle = value;
                CreateAppearance();
            }
        }

        /// <summary>
        /// Builds the normal appearance from the current opacity, rectangle, rotation, border width
        /// and border color. The previous AP dictionary is replaced as a whole.
        /// </summary>
        internal override void CreateAppearance()
        {
            var borderFormStream = new PdfCosStream();
            borderFormStream[PdfNames.Type] = PdfNames.XObject;
            borderFormStream[PdfNames.Subtype] = PdfNames.Form;
            borderFormStream[PdfNames.FormType] = new PdfCosNumber(1);
            var procSet = new PdfCosArray();
            procSet.Add(PdfNames.PDF);
            var borderResources = new PdfCosDictionary();
            borderResources[PdfNames.ProcSet] = procSet;
            string opacitySource = "";
            // Only an opacity from 0 up to just below 1 adds a graphics state named /Opacity with
            // both CA and ca set. At full opacity no resource is written and opacitySource stays
            // empty.
            if (this.Opacity < 1 && this.Opacity >= 0)
            {
                var opacityState = new PdfCosDictionaryContainer();
                opacityState[PdfNames.Type] = PdfNames.ExtGState;
                opacityState[PdfNames.CA] = new PdfCosNumber(this.Opacity);
                opacityState[PdfNames.ca] = new PdfCosNumber(this.Opacity);
                var extGrState = new PdfCosDictionary();

                extGrState["/Opacity"] = opacityState;
                borderResources[PdfNames.ExtGState] = extGrState;
                opacitySource = "/Opacity gs\r\n";
            }
            borderFormStream[PdfNames.Resources] = borderResources;
            var menuSize = this.Rectangle;
            var width = menuSize.Width;
            var height = menuSize.Height;
            const int angle = 90;
            int rotation = this.Rotation;
            // For ±90 and ±270 degrees the box sides are swapped. A 100x50 rectangle at 90 degrees
            // gets the BBox 0 0 50 100, which the rotation matrix then turns back onto the 100x50
            // rectangle. 180 and 0 keep the original sides.
            if (rotation == angle || rotation == -angle || rotation == 3 * angle || rotation == -3 * angle)
            {
                width = menuSize.Height;
                height = menuSize.Width;
            }
            var bBox = new double[] { 0, 0, width, height };
            borderFormStream[PdfNames.BBox] = new PdfCosArray(bBox);
            var borderFormStreamMatrix = ContentStreamBuilder.BoxRotationMatrix(bBox, rotation);
            borderFormStream[PdfNames.Matrix] = new PdfCosArray(borderFormStreamMatrix);
            borderFormStream.InternalStream = new PdfBlockStream();
            PdfSyntaxWriter.WriteText(borderFormStream.InternalStream, opacitySource);
            double thickness = this.BorderWidth;
            // The painting operator comes from this table by index. With no border color or zero
            // thickness the index stays 0, and the empty entry is written after the rectangle.
            string[] actions = { "", "f", "S", "B" };
            int actionIndex = 0;
            var borderColor = this.BorderColor;
            if (borderColor != null && thickness > 0)
            {
                var colorSource = borderColor.GetComponents(doubleBuffer, 0);
                // The final true argument is what distinguishes this border-color write from the
                // interior fill in CreateOverlayStream, which passes false.
                PdfSyntaxWriter.WriteDeviceColor(borderFormStream.InternalStream, doubleBuffer, 0, colorSource, true);
                actionIndex = 2;
            }
            if (thickness > 0)
            {
                PdfSyntaxWriter.WriteReals(borderFormStream.InternalStream, new double[] { thickness });
                PdfSyntaxWriter.WriteText(borderFormStream.InternalStream, "w\n");
            }
            // The rectangle is inset by half the line width so the stroke stays inside the BBox.
            // For a 100x50 box and width 2 this writes 1 1 98 48 re.
            PdfSyntaxWriter.WriteReals(borderFormStream.InternalStream, new double[] { thickness / 2, thickness / 2, width - thickness, height - thickness });
            PdfSyntaxWriter.WriteText(borderFormStream.InternalStream, "re\n");
            PdfSyntaxWriter.WriteText(borderFormStream.InternalStream, actions[actionIndex] + "\n");
            // The content is compressed only after all operators are written. The Filter entry
            // must name FlateDecode so readers inflate it.
            borderFormStream.InternalStream = StreamFilters.FlateEncode(borderFormStream.InternalStream);
            borderFormStream[PdfNames.Filter] = PdfNames.FlateDecode;
            var appearanceDictionary = new PdfCosDictionary();
            appearanceDictionary[PdfNames.N] = borderFormStream;
            // A single stream object serves as both the R and D entries, so both states share one
            // overlay drawing.
            var rolloverStreamContainer = CreateOverlayStream();
            appearanceDictionary[PdfNames.R] = rolloverStreamContainer;
            appearanceDictionary[PdfNames.D] = rolloverStreamContainer;

            CosDict[PdfNames.AP] = appearanceDictionary;
            appearance = new PdfAnnotationAppearance(borderFormStream);
        }

        /// <summary>
        /// Builds the overlay form with the same BBox and rotation rules as the border form. If an
        /// overlay appearance is present it is scaled to the box and drawn. Otherwise the full box
        /// is filled with the interior color.
        /// </summary>
        internal PdfCosStream CreateOverlayStream()
        {
            var overlayFormStream = new PdfCosStream();
            overlayFormStream[PdfNames.Type] = PdfNames.XObject;
            overlayFormStream[PdfNames.Subtype] = PdfNames.Form;
            overlayFormStream[PdfNames.FormType] = new PdfCosNumber(1);
            var procSet = new PdfCosArray();
            procSet.Add(PdfNames.PDF);
            var overlayResources = new PdfCosDictionary();
            overlayResources[PdfNames.ProcSet] = procSet;
            overlayFormStream[PdfNames.Resources] = overlayResources;

            var menuSize = this.Rectangle;
            var width = menuSize.Width;
            var height = menuSize.Height;
            const int angle = 90;
            int rotation = this.Rotation;
            if (rotation == angle || rotation == -angle || rotation == 3 * angle || rotation == -3 * angle)
            {
                width = menuSize.Height;
                height = menuSize.Width;
            }
            var bBox = new double[] { 0, 0, width, height };
            overlayFormStream[PdfNames.BBox] = new PdfCosArray(bBox);
            var bBoxMatrix = ContentStreamBuilder.BoxRotationMatrix(bBox, rotation);
            overlayFormStream[PdfNames.Matrix] = new PdfCosArray(bBoxMatrix);
            overlayFormStream.InternalStream = new PdfBlockStream();
            if (overlayAppearance != null)
            {
                var xObjectDictionary = new PdfCosDictionary();
                overlayResources[PdfNames.XObject] = xObjectDictionary;

                xObjectDictionary["/OverlayAppearance"] = overlayAppearance.ContentStreamContainer;
                // The cm operator stretches the overlay to the box. A 200x100 box with a 100x50
                // overlay writes 2 0 0 2 0 0 cm before /OverlayAppearance Do.
                PdfSyntaxWriter.WriteReals(overlayFormStream.InternalStream, new double[]{ width/overlayAppearance.Width, 0, 0, height/overlayAppearance.Height, 0, 0 });
                PdfSyntaxWriter.WriteText(overlayFormStream.InternalStream, " cm\n/OverlayAppearance Do");
            }
            else
            {
                // Thickness 0 makes the rectangle cover the whole box, 0 0 width height. It is
                // filled with f only when an interior color exists, otherwise the empty operator
                // entry is written.
                double thickness = 0;
                string[] actions = { "", "f", "S", "B" };
                int actionIndex = 0;
                var fillColor = this.OverlayInteriorColor;
                if (fillColor != null)
                {
                    var colorSource = fillColor.GetComponents(doubleBuffer, 0);
                    PdfSyntaxWriter.WriteDeviceColor(overlayFormStream.InternalStream, doubleBuffer, 0, colorSource, false);
                    actionIndex++;
                }
                PdfSyntaxWriter.WriteReals(overlayFormStream.InternalStream, new double[] { thickness / 2, thickness / 2, width - thickness, height - thickness });
                PdfSyntaxWriter.WriteText(overlayFormStream.InternalStream, "re\n");
                PdfSyntaxWriter.WriteText(overlayFormStream.InternalStream, actions[actionIndex] + "\n");
            }
            overlayFormStream.InternalStream = StreamFilters.FlateEncode(overlayFormStream.InternalStream);
            overlayFormStream[PdfNames.Filter] = PdfNames.FlateDecode;
            return overlayFormStream;
        }
    }
}
