/*
 * Models a square markup annotation and draws its own appearance stream from the rectangle,
 * rotation, opacity, border colour, border width and interior colour. Each setter in this class
 * for one of these inputs calls CreateAppearance. That method rebuilds the whole /AP entry from
 * scratch, so the appearance matches the latest change. Border colour is kept in /C, interior
 * colour in /IC, and border width in the /W entry of the /BS dictionary. Colours are stored as
 * arrays of components in the 0–1 range and decoded by array length.
 */
namespace Mivoza.Pdf.Annotations
{
    using Mivoza.Pdf;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Graphics;
    using Mivoza.Pdf.Pcl;
    using System;

    public class PdfSquareAnnotation : PdfMarkupAnnotation
    {        
        /// <summary>
        /// A new annotation starts as a 1 by 1 rectangle at the origin with a red border (1, 0, 0)
        /// and no interior fill. The appearance is built only after those entries exist.
        /// </summary>
        public PdfSquareAnnotation()
        {
            this.CosDict[PdfNames.Subtype] = PdfNames.Square;
            this.CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            this.CosDict[PdfNames.C] = new PdfCosArray(new double[] { 1, 0, 0 });

            this.annotationType = PdfAnnotationType.Square;
            this.CreateAppearance();
        }

        /// <summary>
        /// Loaded annotations keep their stored appearance, and nothing is regenerated until a
        /// property is set.
        /// </summary>
        internal PdfSquareAnnotation(PdfCosDictionary dictionary)
            : base(dictionary)
        {
            this.annotationType = PdfAnnotationType.Square;
        }

        public PdfColor InteriorColor
        {
            get
            {
                PdfColor ret = null;
                // The length of /IC selects gray (1), RGB (3) or CMYK (4). Any other length, or a
                // missing array, means no fill.
                PdfCosArray daArray = this.CosDict[PdfNames.IC] as PdfCosArray;

                if (daArray != null)
                {
                    double[] values = daArray.ReadArrayData();

                    switch (values.Length)
                    {
                        case 1:
                            ret = new PdfGrayColor(values[0]);
                            break;
                        case 3:
                            ret = new PdfRgbColor(
                                (byte)((255 * values[0]) + 0.5),
                                (byte)((255 * values[1]) + 0.5),
                                (byte)((255 * values[2]) + 0.5));
                            break;
                        case 4:
                            ret = new PdfCmykColor(values[0], values[1], values[2], values[3]);
                            break;
                    }
                }

                return ret;
            }
            set
            {
                // The getter builds a new colour object on each call, so this reference test skips
                // the update only when both the stored colour and the new value are null.
                if ((object)this.InteriorColor != (object)value)
                {
                    if (value != null)
                    {
                        if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                        {
                            throw new ArgumentOutOfRangeException("InteriorColor", "InteriorColor must be Gray, RGB or CMYK.");
                        }

                        double[] data = value.Components;

                        this.CosDict[PdfNames.IC] = new PdfCosArray(data);
                    }
                    else
                    {
                        // Null removes /IC, which leaves the rectangle unfilled.
                        this.CosDict[PdfNames.IC] = null;
                    }

                    this.CreateAppearance();
                }
            }
        }

        public PdfColor BorderColor
        {
            get
            {
                PdfColor ret = null;
                // Same decoding as InteriorColor, applied to /C. Null means CreateAppearance
                // strokes no border.
                PdfCosArray cArray = this.CosDict[PdfNames.C] as PdfCosArray;
                
                if (cArray != null)
                {
                    double[] values = cArray.ReadArrayData();

                    switch (values.Length)
                    {
                        case 1:
                            ret = new PdfGrayColor(values[0]);
                            break;
                        case 3:
                            ret = new PdfRgbColor(
                                (byte)((255 * values[0]) + 0.5),
                                (byte)((255 * values[1]) + 0.5),
                                (byte)((255 * values[2]) + 0.5));
                            break;
                        case 4:
                            ret = new PdfCmykColor(values[0], values[1], values[2], values[3]);
                            break;
                    }
                }

                return ret;
            }
            set
            {
                if (value != null)
                {
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                    {
                        throw new ArgumentOutOfRangeException("BorderColor", "BorderColor must be Gray, RGB or CMYK.");
                    }

                    double[] data = value.Components;

                    this.CosDict[PdfNames.C] = new PdfCosArray(data);
                }
                else
                {
                    this.CosDict[PdfNames.C] = null;
                }

                this.CreateAppearance();
            }
        }
        
        public double BorderWidth
        {
            get
            {
                // The width defaults to 1 when /BS or its /W entry is absent.
                double ret = 1d;
                PdfCosDictionary bsDictionary = this.CosDict[PdfNames.BS] as PdfCosDictionary;

                if (bsDictionary != null)
                {
                    ret = bsDictionary.GetKeyValueAsNumber("/W", 1d);
                }

                return ret;
            }
            set
            {
                // Negative widths throw. Zero is allowed and makes CreateAppearance skip both the
                // w operator and the border stroke.
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("BorderWidth");
                }

                if (value != this.BorderWidth)
                {
                    PdfCosDictionary bsDictionary = this.CosDict[PdfNames.BS] as PdfCosDictionary;
                    
                    // A missing /BS dictionary is created on demand before /W is written.
                    if (bsDictionary == null)
                    {
                        bsDictionary = new PdfCosDictionary();
                        this.CosDict[PdfNames.BS] = bsDictionary;
                        bsDictionary[PdfNames.S] = PdfNames.S;
                    }

                    bsDictionary[PdfNames.W] = new PdfCosNumber(value);

                    this.CreateAppearance();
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
                // Changing the rectangle regenerates the appearance, because its bounding box and
                // the drawn rectangle both come from these dimensions.
                base.Rectangle = value;
                this.CreateAppearance();
            }
        }
        
        /// <summary>
        /// Builds a Form XObject with a /PDF ProcSet and, when needed, an opacity graphics state.
        /// It then writes colours, the line width, a re operator and one paint operator,
        /// Flate-compresses the content, and installs the result as the only /N entry of a new /AP
        /// dictionary.
        /// </summary>
        internal override void CreateAppearance()
        {
            PdfCosStream appearanceStream = new PdfCosStream();
            appearanceStream[PdfNames.Type] = PdfNames.XObject;
            appearanceStream[PdfNames.Subtype] = PdfNames.Form;
            appearanceStream[PdfNames.FormType] = new PdfCosNumber(1);

            PdfCosArray procSetArray = new PdfCosArray();
            procSetArray.Add(PdfNames.PDF);

            PdfCosDictionary resourceDictionary = new PdfCosDictionary();
            resourceDictionary[PdfNames.ProcSet] = procSetArray;

            string opacityText = string.Empty;

            // Opacity applies only from 0 inclusive up to 1 exclusive. In that range, a graphics
            // state named /Opacity sets both stroking (CA) and non-stroking (ca) alpha, and the
            // content begins with a gs operator that selects it. At 1 or outside the range, no
            // state is added.
            if (this.Opacity < 1.0 && this.Opacity >= 0.0)
            {
                PdfCosDictionaryContainer opacityEntry = new PdfCosDictionaryContainer();
                opacityEntry[PdfNames.Type] = PdfNames.ExtGState;
                opacityEntry[PdfNames.CA] = new PdfCosNumber(this.Opacity);
                opacityEntry[PdfNames.ca] = new PdfCosNumber(this.Opacity);

                PdfCosDictionary extGState = new PdfCosDictionary();
                extGState["/Opacity"] = opacityEntry;
                resourceDictionary[PdfNames.ExtGState] = extGState;

                opacityText = "/Opacity gs\r\n";
            }

            appearanceStream[PdfNames.Resources] = resourceDictionary;

            PdfStandardRectangle rectangle = this.Rectangle;

            double width;
            double height;

            // Quarter turns swap width and height in the bounding box. For example, a 100 by 40
            // rectangle at rotation 90 gets BBox 0 0 40 100, while 180 or 0 keeps 100 by 40.
            // BoxRotationMatrix then supplies /Matrix for the given rotation.
            switch (this.Rotation)
            {
                case 90:
                case -90:
                case 270:
                case -270:
                    width = rectangle.Height;
                    height = rectangle.Width;
                    break;
                default:
                    width = rectangle.Width;
                    height = rectangle.Height;
                    break;
            }

            double[] bboxArray = new double[] { 0, 0, width, height };
            appearanceStream[PdfNames.BBox] = new PdfCosArray(bboxArray);

            double[] matrixArray = ContentStreamBuilder.BoxRotationMatrix(bboxArray, this.Rotation);
            appearanceStream[PdfNames.Matrix] = new PdfCosArray(matrixArray);

            appearanceStream.InternalStream = new PdfBlockStream();

            PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, opacityText);

            double borderWidth = this.BorderWidth;

            // Paint operators by index: 0 paints nothing, 1 fills (f), 2 strokes (S), and 3 fills
            // and strokes (B).
            string[] collArray = new string[]
            {
                string.Empty,
                "f",
                "S",
                "B"
            };

            int paintOperatorIndex = 0;

            // A border sets the index to 2 and an interior colour adds 1. So border plus fill
            // gives 3 (B), fill only gives 1 (f), border only gives 2 (S), and neither leaves the
            // empty operator. A zero-width border is not stroked even when its colour is set.
            if (this.BorderColor != null && borderWidth > 0)
            {
                // GetComponents fills the shared doubleBuffer and returns the component count into
                // zoomValue. That count tells WriteDeviceColor how many values to write.
                int zoomValue = this.BorderColor.GetComponents(this.doubleBuffer, 0);
                PdfSyntaxWriter.WriteDeviceColor(appearanceStream.InternalStream, this.doubleBuffer, 0, zoomValue, true);
                paintOperatorIndex = 2;
            }

            if (this.InteriorColor != null)
            {
                int zoomValue = this.InteriorColor.GetComponents(this.doubleBuffer, 0);
                PdfSyntaxWriter.WriteDeviceColor(appearanceStream.InternalStream, this.doubleBuffer, 0, zoomValue, false);
                paintOperatorIndex++;
            }

            if (borderWidth > 0)
            {
                PdfSyntaxWriter.WriteReals(appearanceStream.InternalStream, borderWidth);
                PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, "w\n");
            }
            
            // The rectangle is inset by half the border width and shrunk by the full width,
            // because a stroke is centred on its path. With width 100 and border 2, the path is 1
            // 1 98 98, and the stroke covers 0 to 100, staying inside the bounding box.
            PdfSyntaxWriter.WriteReals(appearanceStream.InternalStream, borderWidth / 2, borderWidth / 2, width - borderWidth, height - borderWidth);
            PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, "re\n");
            PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, collArray[paintOperatorIndex] + "\n");

            // Compression happens only after all content is written, and /Filter is set to match
            // so readers decode it.
            appearanceStream.InternalStream = StreamFilters.FlateEncode(appearanceStream.InternalStream);
            appearanceStream[PdfNames.Filter] = PdfNames.FlateDecode;

            PdfCosDictionary appearanceDictionary = new PdfCosDictionary();
            appearanceDictionary[PdfNames.N] = appearanceStream;
            this.CosDict[PdfNames.AP] = appearanceDictionary;

            // The cached appearance wraps the same stream that is now stored under /AP /N.
            this.appearance = new PdfAnnotationAppearance(appearanceStream);
        }
    }
}
