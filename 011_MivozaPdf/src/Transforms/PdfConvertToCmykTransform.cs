/*
 * Rewrites content streams so that colour-setting operators and images end up in DeviceCMYK.
 * TransformOperator receives one operator at a time and appends its replacement to output. It
 * keeps the current stroke and fill colour spaces on two stacks that follow q/Q, so that later
 * colour-value operators are read in the space last chosen. Setup and CleanUp reset these stacks
 * when a page starts, or push and pop them around a nested stream. Colour spaces found by resource
 * name are cached per content stream container. Inline and XObject images go through
 * ConvertImageToCmyk, which either rewrites an indexed palette or re-encodes the samples as 8-bit
 * CMYK.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Transforms
{
    #region PdfConvertToCmykTransform

    /// <summary>
    /// Represents PdfConvertToCmykTransform class.
    /// </summary>
    public class PdfConvertToCmykTransform : PdfPageTransform
    {
        #region Private Fields

        /// <summary>
        /// Stack of stroke colour spaces, with the last entry as the current one; pops never remove
        /// the bottom entry, so index Count - 1 is always valid.
        /// </summary>
        List<PdfColorSpace> strokeCSList;
        /// <summary>
        /// Stack of fill colour spaces, kept in step with strokeCSList by the same pushes and pops.
        /// </summary>
        List<PdfColorSpace> fillCSList;
        /// <summary>
        /// Scratch buffer shared by every conversion path; ToDeviceComponents writes device
        /// components here, and only the first three or four are read right after each call, so its
        /// contents are valid only until the next conversion.
        /// </summary>
        double[] colorValues = new double[8];

        /// <summary>
        /// False until the CMYK black prefix has been written for the current page.
        /// </summary>
        bool haveSetCmykColorSpace = false;

        /// <summary>
        /// Resolved colour spaces, keyed first by content stream container and then by resource
        /// name, because each container has its own Resources and the same name may mean different
        /// spaces.
        /// </summary>
        Dictionary<PdfContentStreamContainer, Dictionary<PdfCosName, PdfColorSpace>> cachedColorSpaces = new Dictionary<PdfContentStreamContainer, Dictionary<PdfCosName, PdfColorSpace>>();

        #endregion

        #region Constructors And Destructor

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfConvertToCmykTransform"/> class.
        /// </summary>
        public PdfConvertToCmykTransform() : base()
        {
            // Each stack starts with gray, which matches the PDF initial colour space DeviceGray.
            this.strokeCSList = new List<PdfColorSpace>();
            this.strokeCSList.Add(new PdfGrayColorSpace());

            this.fillCSList = new List<PdfColorSpace>();
            this.fillCSList.Add(new PdfGrayColorSpace());
        }

        #endregion

        #region Override Methods

        /// <summary>
        /// Branches on the operator type and may replace input with a converted operator. Operators
        /// not handled here pass through unchanged, and exactly one operator per input is appended
        /// at the end, after the page prefix if it was written.
        /// </summary>
        protected override void TransformOperator(PdfContentStreamOperator input, List<PdfContentStreamOperator> output)
        {
            // On the first operator of each page, the transform emits DeviceCMYK black for both
            // stroke and fill. This replaces the default gray black before any drawing happens.
            // Setup clears the flag when a page starts, so each page gets this prefix once.
            if (!this.haveSetCmykColorSpace)
            {
                this.haveSetCmykColorSpace = true;

                PdfSetStrokeColorSpaceOperator ssco = new PdfSetStrokeColorSpaceOperator(PdfNames.DeviceCMYK);
                output.Add(ssco);

                // CMYK (0, 0, 0, 1) is full black, the same colour as the default gray 0 it
                // replaces.
                PdfSetStrokeColorOperator sco = new PdfSetStrokeColorOperator(new double[] { 0, 0, 0, 1 });
                output.Add(sco);

                PdfSetFillColorSpaceOperator fsco = new PdfSetFillColorSpaceOperator(PdfNames.DeviceCMYK);
                output.Add(fsco);

                PdfSetFillColorOperator fco = new PdfSetFillColorOperator(new double[] { 0, 0, 0, 1 });
                output.Add(fco);
            }

            if (input.Type == PdfContentStreamOperatorType.SaveGraphicsState)
            {
                // On q the top entry is duplicated, so a colour-space change made at this nesting
                // level can be undone by the matching Q.
                this.strokeCSList.Add(this.strokeCSList[this.strokeCSList.Count - 1]);
                this.fillCSList.Add(this.fillCSList[this.fillCSList.Count - 1]);
            }
            else if (input.Type == PdfContentStreamOperatorType.RestoreGraphicsState)
            {
                // On Q the bottom entry is kept, so an unbalanced Q cannot empty the stacks that
                // later reads index at Count - 1.
                if (this.strokeCSList.Count > 1)
                {
                    this.strokeCSList.RemoveAt(this.strokeCSList.Count - 1);
                }
                if (this.fillCSList.Count > 1)
                {
                    this.fillCSList.RemoveAt(this.fillCSList.Count - 1);
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.SetStrokeColorSpace ||
                input.Type == PdfContentStreamOperatorType.SetFillColorSpace)
            {
                // Resolves the named space by checking the cache first, then the three device
                // names, then the container's Resources/ColorSpace dictionary. If none matches, cs
                // stays null, the operator passes through unchanged and the stacks keep their
                // previous top.
                PdfColorSpace cs = null;

                PdfCosName foundIndex = null;

                PdfSetStrokeColorSpaceOperator sscso = input as PdfSetStrokeColorSpaceOperator;
                if (sscso != null)
                {
                    foundIndex = sscso.ColorSpaceID;
                }
                else
                {
                    // The type check above guarantees that a failed stroke cast means this is a
                    // fill colour-space operator.
                    PdfSetFillColorSpaceOperator sfcso = input as PdfSetFillColorSpaceOperator;
                    foundIndex = sfcso.ColorSpaceID;
                }

                // The per-container cache is created the first time a colour-space operator is
                // seen in that container.
                if (!this.cachedColorSpaces.ContainsKey(this.Context))
                {
                    this.cachedColorSpaces[this.Context] = new Dictionary<PdfCosName, PdfColorSpace>();
                }

                Dictionary<PdfCosName, PdfColorSpace> cscs = this.cachedColorSpaces[this.Context];

                if (cscs.ContainsKey(foundIndex))
                {
                    cs = cscs[foundIndex];
                }
                else if (foundIndex.Value == "/DeviceRGB" ||
                    foundIndex.Value == "/DeviceCMYK" ||
                    foundIndex.Value == "/DeviceGray")
                {
                    // Device names are compared including the leading slash held in Value.
                    cs = PdfColorSpace.CreateFromCosColorSpace(foundIndex);
                }
                else
                {
                    PdfCosDictionary resourcesDictionary = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
                    if (resourcesDictionary != null)
                    {
                        PdfCosDictionary colorSpaceDictionary = resourcesDictionary[PdfNames.ColorSpace] as PdfCosDictionary;
                        if (colorSpaceDictionary != null)
                        {
                            PdfCosObject colorSpace = colorSpaceDictionary[foundIndex];

                            if (colorSpace != null)
                            {
                                cs = PdfColorSpace.CreateFromCosColorSpace(colorSpace);
                            }
                        }
                    }
                }

                if (cs != null)
                {
                    // Indexed spaces are initialised before any colour value is converted through
                    // them.
                    if (cs.Type == PdfColorSpaceType.Indexed)
                    {
                        cs.Init();
                    }

                    if (input.Type == PdfContentStreamOperatorType.SetStrokeColorSpace)
                    {
                        // The stack records the original space so that later sc/scn values are
                        // read in it. The operator itself becomes DeviceCMYK, except for Pattern
                        // spaces, where the original operator is kept because pattern selection by
                        // scn still needs it.
                        this.strokeCSList[this.strokeCSList.Count - 1] = cs;
                        if (cs.Type != PdfColorSpaceType.Pattern)
                        {
                            input = new PdfSetStrokeColorSpaceOperator(PdfNames.DeviceCMYK);
                        }
                    }
                    else
                    {
                        this.fillCSList[this.fillCSList.Count - 1] = cs;
                        if (cs.Type != PdfColorSpaceType.Pattern)
                        {
                            input = new PdfSetFillColorSpaceOperator(PdfNames.DeviceCMYK);
                        }
                    }

                    // Device spaces are cached too, so the next lookup of the same name in this
                    // container hits the cache.
                    cscs[foundIndex] = cs;
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.SetStrokeColor)
            {
                // Components are read in the current stroke space and mapped to CMYK. For example,
                // gray 0.25 gives K = 0.75 with C, M and Y left at 0 from the fresh array. A
                // device type other than RGB, CMYK or Gray leaves all four values at 0.
                double[] values = new double[4];

                PdfSetStrokeColorOperator sco = input as PdfSetStrokeColorOperator;

                this.strokeCSList[this.strokeCSList.Count - 1].ToDeviceComponents(sco.ColorComponents, 0, colorValues, 0);

                if (this.strokeCSList[this.strokeCSList.Count - 1].DeviceType == PdfColorSpaceType.Rgb)
                {
                    PdfColorUtility.ConvertRgbToCmyk(colorValues[0], colorValues[1], colorValues[2],
                        out values[0], out values[1], out values[2], out values[3]);
                }
                else if (this.strokeCSList[this.strokeCSList.Count - 1].DeviceType == PdfColorSpaceType.Cmyk)
                {
                    for (int i = 0; i < values.Length; i++)
                    {
                        values[i] = colorValues[i];
                    }
                }
                else if (this.strokeCSList[this.strokeCSList.Count - 1].DeviceType == PdfColorSpaceType.Gray)
                {
                    values[3] = 1 - colorValues[0];
                }

                // Four values match the DeviceCMYK space that replaced the stroke colour-space
                // operator.
                input = new PdfSetStrokeColorOperator(values);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetFillColor)
            {
                // Same mapping as the stroke case above, using the fill stack.
                double[] values = new double[4];

                PdfSetFillColorOperator sco = input as PdfSetFillColorOperator;

                this.fillCSList[this.fillCSList.Count - 1].ToDeviceComponents(sco.ColorComponents, 0, colorValues, 0);

                if (this.fillCSList[this.fillCSList.Count - 1].DeviceType == PdfColorSpaceType.Rgb)
                {
                    PdfColorUtility.ConvertRgbToCmyk(colorValues[0], colorValues[1], colorValues[2],
                        out values[0], out values[1], out values[2], out values[3]);
                }
                else if (this.fillCSList[this.fillCSList.Count - 1].DeviceType == PdfColorSpaceType.Cmyk)
                {
                    for (int i = 0; i < values.Length; i++)
                    {
                        values[i] = colorValues[i];
                    }
                }
                else if (this.fillCSList[this.fillCSList.Count - 1].DeviceType == PdfColorSpaceType.Gray)
                {
                    values[3] = 1 - colorValues[0];
                }

                input = new PdfSetFillColorOperator(values);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetStrokeColorN)
            {
                double[] values = new double[4];

                PdfSetStrokeColorNOperator sco = input as PdfSetStrokeColorNOperator;

                // Under a Pattern space the scn operator is left as is, with its pattern name and
                // components. Otherwise it is converted and written as a plain sc operator.
                if (this.strokeCSList[this.strokeCSList.Count - 1].Type != PdfColorSpaceType.Pattern)
                {
                    this.strokeCSList[this.strokeCSList.Count - 1].ToDeviceComponents(sco.ColorComponents, 0, colorValues, 0);

                    if (this.strokeCSList[this.strokeCSList.Count - 1].DeviceType == PdfColorSpaceType.Rgb)
                    {
                        PdfColorUtility.ConvertRgbToCmyk(colorValues[0], colorValues[1], colorValues[2],
                            out values[0], out values[1], out values[2], out values[3]);
                    }
                    else if (this.strokeCSList[this.strokeCSList.Count - 1].DeviceType == PdfColorSpaceType.Cmyk)
                    {
                        for (int i = 0; i < values.Length; i++)
                        {
                            values[i] = colorValues[i];
                        }
                    }
                    else if (this.strokeCSList[this.strokeCSList.Count - 1].DeviceType == PdfColorSpaceType.Gray)
                    {
                        values[3] = 1 - colorValues[0];
                    }

                    input = new PdfSetStrokeColorOperator(values);
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.SetFillColorN)
            {
                double[] values = new double[4];

                PdfSetFillColorNOperator sco = input as PdfSetFillColorNOperator;

                // Same as the stroke scn case, using the fill stack.
                if (this.fillCSList[this.fillCSList.Count - 1].Type != PdfColorSpaceType.Pattern)
                {
                    this.fillCSList[this.fillCSList.Count - 1].ToDeviceComponents(sco.ColorComponents, 0, colorValues, 0);

                    if (this.fillCSList[this.fillCSList.Count - 1].DeviceType == PdfColorSpaceType.Rgb)
                    {
                        PdfColorUtility.ConvertRgbToCmyk(colorValues[0], colorValues[1], colorValues[2],
                            out values[0], out values[1], out values[2], out values[3]);
                    }
                    else if (this.fillCSList[this.fillCSList.Count - 1].DeviceType == PdfColorSpaceType.Cmyk)
                    {
                        for (int i = 0; i < values.Length; i++)
                        {
                            values[i] = colorValues[i];
                        }
                    }
                    else if (this.fillCSList[this.fillCSList.Count - 1].DeviceType == PdfColorSpaceType.Gray)
                    {
                        values[3] = 1 - colorValues[0];
                    }

                    input = new PdfSetFillColorOperator(values);
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.SetGrayStroke)
            {
                PdfSetGrayStrokeOperator op = input as PdfSetGrayStrokeOperator;
                // The stack records Gray so that a later sc is read as one gray component. The
                // output is a k-style CMYK operator, so gray 0.2 becomes K = 0.8.
                this.strokeCSList[this.strokeCSList.Count - 1] = new PdfGrayColorSpace();
                input = new PdfSetCmykStrokeOperator(0, 0, 0, 1 - op.G);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetGrayFill)
            {
                PdfSetGrayFillOperator op = input as PdfSetGrayFillOperator;
                // Fill counterpart of the gray stroke case: gray 1 (white) becomes CMYK (0, 0, 0,
                // 0).
                this.fillCSList[this.fillCSList.Count - 1] = new PdfGrayColorSpace();
                input = new PdfSetCmykFillOperator(0, 0, 0, 1 - op.G);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetRgbStroke)
            {
                PdfSetRgbStrokeOperator op = input as PdfSetRgbStrokeOperator;
                double[] rgbColor = new double[] { op.R, op.G, op.B };
                double[] cmykColor = new double[4];

                // The RGB triple is converted directly, and the stack records RGB for any later sc
                // values.
                PdfColorUtility.ConvertRgbToCmyk(rgbColor[0], rgbColor[1], rgbColor[2], out cmykColor[0], out cmykColor[1], out cmykColor[2], out cmykColor[3]);

                this.strokeCSList[this.strokeCSList.Count - 1] = new PdfRgbColorSpace();
                input = new PdfSetCmykStrokeOperator(cmykColor[0], cmykColor[1], cmykColor[2], cmykColor[3]);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetRgbFill)
            {
                PdfSetRgbFillOperator op = input as PdfSetRgbFillOperator;
                double[] rgbColor = new double[] { op.R, op.G, op.B };
                double[] cmykColor = new double[4];

                PdfColorUtility.ConvertRgbToCmyk(rgbColor[0], rgbColor[1], rgbColor[2], out cmykColor[0], out cmykColor[1], out cmykColor[2], out cmykColor[3]);

                this.fillCSList[this.fillCSList.Count - 1] = new PdfRgbColorSpace();
                input = new PdfSetCmykFillOperator(cmykColor[0], cmykColor[1], cmykColor[2], cmykColor[3]);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetCmykStroke)
            {
                // CMYK operators are kept unchanged; only the stack is updated so that later sc
                // values are read as four components.
                this.strokeCSList[this.strokeCSList.Count - 1] = new PdfCmykColorSpace();
            }
            else if (input.Type == PdfContentStreamOperatorType.SetCmykFill)
            {
                this.fillCSList[this.fillCSList.Count - 1] = new PdfCmykColorSpace();
            }
            else if (input.Type == PdfContentStreamOperatorType.BeginImageData)
            {
                PdfBeginImageDataOperator op = input as PdfBeginImageDataOperator;
                
                // The inline image's colour space comes from its own dictionary; only gray images
                // are skipped here, and images without data are left alone.
                PdfColorSpace cs = PdfColorSpace.CreateFromCosColorSpace(op.ImageDictionary[PdfNames.ColorSpace]);
                if (cs != null && 
                    cs.Type != PdfColorSpaceType.Gray && op.ImageData != null)
                {
                    // The inline bytes are copied into a stream with the same dictionary entries
                    // so that the shared image converter can read them; compress is false, so the
                    // result stays unfiltered.
                    PdfCosStream cosStream = new PdfCosStream(op.ImageDictionary.Items);
                    cosStream.InternalStream = new PdfBlockStream();
                    cosStream.InternalStream.Write(op.ImageData, 0, op.ImageData.Length);

                    PdfCosStream convertedImage = ConvertImageToCmyk(cosStream, cs, false);
                    // The inline operator takes the converted bytes together with the new
                    // ColorSpace and BitsPerComponent, so the dictionary matches the data.
                    op.ImageData = (convertedImage.DecodedStream as PdfBlockStream).ToArray();
                    op.ImageDictionary[PdfNames.ColorSpace] = convertedImage[PdfNames.ColorSpace];
                    op.ImageDictionary[PdfNames.BitsPerComponent] = convertedImage[PdfNames.BitsPerComponent];
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.DisplayXObject)
            {
                // Only image XObjects are handled, through the cast; the stream is looked up by
                // name in the current container's Resources/XObject dictionary.
                PdfDisplayImageXObjectOperator dxo = input as PdfDisplayImageXObjectOperator;
                if (dxo != null)
                {
                    PdfCosDictionary resourcesDictionary = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
                    if (resourcesDictionary != null)
                    {
                        PdfCosDictionary xobjectDictionary = resourcesDictionary[PdfNames.XObject] as PdfCosDictionary;
                        if (xobjectDictionary != null)
                        {
                            PdfCosStream xobject = xobjectDictionary[dxo.ImageID] as PdfCosStream;

                            if (xobject != null)
                            {
                                PdfColorSpace cs = PdfColorSpace.CreateFromCosColorSpace(xobject[PdfNames.ColorSpace]);
                                if (cs != null &&
                                    cs.Type != PdfColorSpaceType.Gray &&
                                    cs.Type != PdfColorSpaceType.Cmyk)  
                                {
                                    // The converted stream replaces the entry in the XObject
                                    // dictionary, so later Do operators for the same name in this
                                    // container find it. Its colour space is then CMYK, which this
                                    // check skips.
                                    PdfCosStream convertedXObject = ConvertImageToCmyk(xobject, cs, true);
                                    xobjectDictionary[dxo.ImageID] = convertedXObject;
                                }
                            }
                        }
                    }
                }
            }

            // Every branch reaches this line, so the original or the replacement operator is
            // always written.
            output.Add(input);
        }

        protected override void Setup()
        {
            // A page starts from the initial graphics state: its prefix is written again and the
            // stacks hold only the gray default. A nested form or pattern goes on from the state
            // where it is drawn, saved as by q; CleanUp restores that state after it, as a form's
            // colour spaces do not outlast it.
            if (this.transformedStreams.Count == 1)
            {
                this.haveSetCmykColorSpace = false;
                this.strokeCSList = new List<PdfColorSpace> { new PdfGrayColorSpace() };
                this.fillCSList = new List<PdfColorSpace> { new PdfGrayColorSpace() };
            }
            else
            {
                this.strokeCSList.Add(this.strokeCSList[this.strokeCSList.Count - 1]);
                this.fillCSList.Add(this.fillCSList[this.fillCSList.Count - 1]);
            }
        }

        protected override void CleanUp()
        {
            // After a nested form or pattern, the state saved when it started is restored; as in
            // the restore branch, the bottom entry is never popped.
            if (this.transformedStreams.Count > 0)
            {
                if (this.strokeCSList.Count > 1)
                {
                    this.strokeCSList.RemoveAt(this.strokeCSList.Count - 1);
                }
                if (this.fillCSList.Count > 1)
                {
                    this.fillCSList.RemoveAt(this.fillCSList.Count - 1);
                }
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Takes one of two paths. For Indexed spaces only the palette is rewritten, the sample
        /// indices stay as they are, and the same stream is returned. For other spaces the samples
        /// are rebuilt as a new 8-bit CMYK stream that takes over the soft mask.
        /// </summary>
        PdfCosStream ConvertImageToCmyk(PdfCosStream image, PdfColorSpace cs, bool compress)
        {
            // The SMask is read before the image may be replaced, because the stream built by
            // CreateCmykImage starts without one.
            PdfCosDictionary sMask = image[PdfNames.SMask] as PdfCosDictionary;

            if (cs.Type == PdfColorSpaceType.Indexed)
            {
                PdfIndexedColorSpace ics = cs as PdfIndexedColorSpace;
                // Palettes whose base is already Gray or CMYK are left unchanged.
                if (ics.BaseColorSpace.DeviceType != PdfColorSpaceType.Gray &&
                    ics.BaseColorSpace.DeviceType != PdfColorSpaceType.Cmyk)
                {
                    ics.Init();
                    byte[] readData = ics.RgbColorTable;
                    // The RGB table holds three bytes per entry, read as 0..1 values, and the new
                    // table holds four bytes per entry. For example, a 256-entry palette goes from
                    // 768 bytes to 1024 bytes.
                    int count = readData.Length / 3;
                    double[] cmyk = new double[4];
                    byte[] colorTable = new byte[count * 4];

                    for (int i = 0; i < count; i++)
                    {
                        PdfColorUtility.ConvertRgbToCmyk(readData[3 * i] / 255.0, readData[3 * i + 1] / 255.0, readData[3 * i + 2] / 255.0,
                            out cmyk[0], out cmyk[1], out cmyk[2], out cmyk[3]);
                        // Adding 0.5 before the byte cast rounds to the nearest value; for
                        // example, 0.5 × 255 = 127.5 becomes 128.
                        colorTable[4 * i] = (byte)(cmyk[0] * 255 + 0.5);
                        colorTable[4 * i + 1] = (byte)(cmyk[1] * 255 + 0.5);
                        colorTable[4 * i + 2] = (byte)(cmyk[2] * 255 + 0.5);
                        colorTable[4 * i + 3] = (byte)(cmyk[3] * 255 + 0.5);
                    }
                    // The base space becomes CMYK together with a table of count × 4 bytes, so the
                    // table length matches four components per entry.
                    ics.BaseColorSpace = new PdfCmykColorSpace();
                    ics.ColorTable = colorTable;
                }
            }
            else
            {
                // The stream is turned into a PdfVisualImage whose ColorSpace and ImageStream feed
                // CreateCmykImage.
                PdfVisualImage visualImage = PdfImageDecoder.ShowTemplate(image, true);
                image = this.CreateCmykImage(visualImage, compress);
                image[PdfNames.SMask] = sMask;
            }

            if (sMask != null)
            {
                // Under PDF rules a Matte array is given in the parent image's colour space, so it
                // is converted to CMYK along with the image.
                PdfCosArray matte = sMask[PdfNames.Matte] as PdfCosArray;
                if (matte != null)
                {
                    sMask[PdfNames.Matte] = this.ConvertMatteToCmyk(matte, cs);
                }
            }

            return image;
        }

        /// <summary>
        /// Reads componentCount bytes per pixel into workBuffer, scales them from 0..255 to 0..1,
        /// converts them through the image's colour space, maps the result to CMYK and appends four
        /// bytes. readBuffer and workBuffer are the same array, so each pixel's output is written
        /// over its input after the input has been read.
        /// </summary>
        PdfCosStream CreateCmykImage(PdfVisualImage visualImage, bool compress)
        {
            byte[] readBuffer = this.workBuffer;

            PdfBlockStream ms = new PdfBlockStream();

            int componentCount = visualImage.ColorSpace.ColorComponentCount;

            // Samples are converted one by one at 8 bits per component; other depths are widened
            // to 8 bits first.
            WidenSamplesTo8Bits(visualImage);
            if (visualImage.BitsPerComponent == 8)
            {
                double[] grayValue = new double[componentCount];
                double[] rgbValues = new double[4];

                // The loop stops at the first short read, so a trailing partial pixel is dropped.
                while (visualImage.ImageStream.Read(this.workBuffer, 0, componentCount) == componentCount)
                {
                    for (int i = 0; i < componentCount; i++)
                    {
                        // A sample byte of 64 becomes 64 / 255 ≈ 0.251; in a gray image that gives
                        // K ≈ 0.749, stored as byte 191.
                        grayValue[i] = readBuffer[i] / 255.0;
                    }

                    visualImage.ColorSpace.ToDeviceComponents(grayValue, 0, colorValues, 0);

                    if (visualImage.ColorSpace.DeviceType == PdfColorSpaceType.Rgb)
                    {
                        PdfColorUtility.ConvertRgbToCmyk(colorValues[0], colorValues[1], colorValues[2],
                            out rgbValues[0], out rgbValues[1], out rgbValues[2], out rgbValues[3]);
                    }
                    else if (visualImage.ColorSpace.DeviceType == PdfColorSpaceType.Cmyk)
                    {
                        for (int i = 0; i < rgbValues.Length; i++)
                        {
                            rgbValues[i] = colorValues[i];
                        }
                    }
                    else if (visualImage.ColorSpace.DeviceType == PdfColorSpaceType.Gray)
                    {
                        // rgbValues holds CMYK here and is reused for every pixel, so C, M and Y
                        // are set explicitly.
                        rgbValues[0] = rgbValues[1] = rgbValues[2] = 0;
                        rgbValues[3] = 1 - colorValues[0];
                    }

                    // With CMYK written back to the first four bytes, each output pixel is four
                    // bytes long whatever componentCount was.
                    readBuffer[0] = (byte)(rgbValues[0] * 255 + 0.5);
                    readBuffer[1] = (byte)(rgbValues[1] * 255 + 0.5);
                    readBuffer[2] = (byte)(rgbValues[2] * 255 + 0.5);
                    readBuffer[3] = (byte)(rgbValues[3] * 255 + 0.5);

                    ms.Write(readBuffer, 0, 4);
                }
            }

            // The stream is rewound so that FlateEncode or a later reader starts at the first
            // byte.
            ms.Position = 0;

            PdfCosStream stream = new PdfCosStream();
            // The new stream carries only these entries; ConvertImageToCmyk adds the SMask
            // afterwards.
            stream[PdfNames.Type] = PdfNames.XObject;
            stream[PdfNames.Subtype] = PdfNames.Image;
            stream[PdfNames.Width] = new PdfCosNumber(visualImage.Width);
            stream[PdfNames.Height] = new PdfCosNumber(visualImage.Height);
            stream[PdfNames.ColorSpace] = PdfNames.DeviceCMYK;
            stream[PdfNames.BitsPerComponent] = new PdfCosNumber(8);
            // XObjects are Flate-compressed, while inline images take the unfiltered stream
            // because their bytes are copied straight into the operator.
            if (compress)
            {
                stream[PdfNames.Filter] = PdfNames.FlateDecode;
                stream.InternalStream = StreamFilters.FlateEncode(ms);
            }
            else
            {
                stream.InternalStream = ms;
            }

            return stream;
        }

        /// <summary>
        /// Applies the same mapping as the colour operators to the Matte values, which are read in
        /// the image's original space. For example, Matte gray 1 gives CMYK (0, 0, 0, 0).
        /// </summary>
        PdfCosArray ConvertMatteToCmyk(PdfCosArray matte, PdfColorSpace cs)
        {
            double[] values = new double[4];
            double[] _matte = matte.ReadArrayData();

            cs.ToDeviceComponents(_matte, 0, colorValues, 0);

            if (cs.DeviceType == PdfColorSpaceType.Rgb)
            {
                PdfColorUtility.ConvertRgbToCmyk(colorValues[0], colorValues[1], colorValues[2],
                    out values[0], out values[1], out values[2], out values[3]);
            }
            else if (cs.DeviceType == PdfColorSpaceType.Cmyk)
            {
                for (int i = 0; i < values.Length; i++)
                {
                    values[i] = colorValues[i];
                }
            }
            else if (cs.DeviceType == PdfColorSpaceType.Gray)
            {
                values[0] = values[1] = values[2] = 0;
                values[3] = 1 - colorValues[0];
            }

            return new PdfCosArray(values);
        }

        #endregion
    }

    #endregion
}
