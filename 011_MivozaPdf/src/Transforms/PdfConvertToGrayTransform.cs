/*
 * Rewrites a page's content stream operators so that everything they paint comes out in gray.
 * TransformOperator takes one operator at a time and keeps two stacks, one for the current stroke
 * colour space and one for the fill colour space. These stacks follow q and Q, and Setup and
 * CleanUp bracket each stream. Colour operators are reduced to one gray value using the luminance
 * weights 0.21, 0.72 and 0.07. Inline images and image XObjects are re-encoded as 8-bit DeviceGray
 * through ConvertImageToGray and ConvertColorSpaceToGray. Colour spaces resolved from names are
 * cached per content stream container, so a name used again in the same container is looked up
 * only once.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Transforms
{
    /// <summary>
    /// Operators pass through one by one, and the class keeps state across calls. The order of
    /// calls therefore matters: stack contents built from earlier operators decide how later colour
    /// operands are read.
    /// </summary>
    public class PdfConvertToGrayTransform : PdfPageTransform
    {
        #region "Public Constructors"

        /// <summary>
        /// Each stack starts with one DeviceGray entry, the colour space of the initial graphics
        /// state, so colour operators met before any cs or CS still have a space to read their
        /// operands in.
        /// </summary>
        public PdfConvertToGrayTransform()
        {
            m_StrokeCS = new List<PdfColorSpace>();
            m_StrokeCS.Add(new PdfGrayColorSpace());

            m_FillCS = new List<PdfColorSpace>();
            m_FillCS.Add(new PdfGrayColorSpace());

            // Scratch buffer for the device components written by ToDeviceComponents. Every colour
            // conversion in this class reuses it.
            m_TempColor = new double[8];

            m_FontInitialized = new Dictionary<PdfContentStreamContainer, Dictionary<PdfCosName, PdfColorSpace>>();
        }

        #endregion

        #region "Methods"

        protected override void TransformOperator(PdfContentStreamOperator input, List<PdfContentStreamOperator> output)
        {
            if (input.Type == PdfContentStreamOperatorType.SaveGraphicsState)
            {
                // q pushes the same space object again. Later changes replace the top slot with a
                // new object and never alter the shared one, so Q can drop the inner entry and the
                // outer space comes back unchanged.
                m_StrokeCS.Add(m_StrokeCS[m_StrokeCS.Count - 1]);
                m_FillCS.Add(m_FillCS[m_FillCS.Count - 1]);
            }
            else if (input.Type == PdfContentStreamOperatorType.RestoreGraphicsState)
            {
                m_StrokeCS.RemoveAt(m_StrokeCS.Count - 1);
                m_FillCS.RemoveAt(m_FillCS.Count - 1);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetStrokeColorSpace || input.Type == PdfContentStreamOperatorType.SetFillColorSpace)
            {
                PdfColorSpace colorSpace = null;

                PdfCosName csid = null;
                // The operator is either CS or cs. When the stroke cast fails, the fill cast is
                // taken to succeed.
                PdfSetStrokeColorSpaceOperator sop = (input as PdfSetStrokeColorSpaceOperator);
                if (sop != null)
                    csid = sop.ColorSpaceID;
                else
                {
                    PdfSetFillColorSpaceOperator fop = (input as PdfSetFillColorSpaceOperator);
                    csid = fop.ColorSpaceID;
                }

                // The cache is kept per container because the same resource name can point to
                // different colour spaces in different resource dictionaries.
                if (!m_FontInitialized.ContainsKey(Context))
                    m_FontInitialized[Context] = new Dictionary<PdfCosName, PdfColorSpace>();

                Dictionary<PdfCosName, PdfColorSpace> fontInitializedInContext = m_FontInitialized[Context];

                // The name is resolved in a fixed order: the cache for this container first, then
                // the three device names built directly, then the /ColorSpace entry of the
                // container's /Resources. If none of these gives a space, colorSpace stays null,
                // the operator goes out unchanged and the stack is left as it was.
                if (fontInitializedInContext.ContainsKey(csid))
                {
                    colorSpace = fontInitializedInContext[csid];
                }
                else if (csid.Value == "/DeviceRGB" || csid.Value == "/DeviceCMYK" || csid.Value == "/DeviceGray")
                {
                    colorSpace = PdfColorSpace.CreateFromCosColorSpace(csid);
                }
                else
                {
                    PdfCosDictionary resources = Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
                    if (resources != null)
                    {
                        PdfCosDictionary cs = resources[PdfNames.ColorSpace] as PdfCosDictionary;
                        if (cs != null)
                        {
                            PdfCosObject csobj = cs[csid];
                            if (csobj != null)
                            {
                                colorSpace = PdfColorSpace.CreateFromCosColorSpace(csobj);
                            }
                        }
                    }
                }

                if (colorSpace != null)
                {
                    // Indexed spaces are initialised before they are stored. Later colour operands
                    // are converted through them.
                    if (colorSpace.Type == PdfColorSpaceType.Indexed)
                    {
                        colorSpace.Init();
                    }

                    if (input.Type == PdfContentStreamOperatorType.SetStrokeColorSpace)
                    {
                        // The stack keeps the original space even though the emitted operator
                        // selects DeviceGray. The operands of later SC and SCN operators in the
                        // source are still in the original space and must be read in it.
                        m_StrokeCS[m_StrokeCS.Count - 1] = colorSpace;
                        // Pattern spaces keep their original operator. Their SCN operand is a
                        // pattern name, not components that could be turned into gray.
                        if (colorSpace.Type != PdfColorSpaceType.Pattern)
                        {
                            input = new PdfSetStrokeColorSpaceOperator(PdfNames.DeviceGray);
                        }
                    }
                    else
                    {
                        m_FillCS[m_FillCS.Count - 1] = colorSpace;
                        if (colorSpace.Type != PdfColorSpaceType.Pattern)
                        {
                            input = new PdfSetFillColorSpaceOperator(PdfNames.DeviceGray);
                        }
                    }

                    // The resolved space is cached only when resolution succeeded, so an
                    // unresolved name is tried again the next time it appears.
                    fontInitializedInContext[csid] = colorSpace;
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.SetStrokeColor)
            {
                PdfSetStrokeColorOperator op = (input as PdfSetStrokeColorOperator);
                PdfColorSpace cs = m_StrokeCS[m_StrokeCS.Count - 1];

                // The operands are read in the tracked space and converted to its device
                // components. These are then reduced to one value by device type. For example, RGB
                // (1, 0, 0) gives 0.21, and (0.5, 0.5, 0.5) gives 0.5, because the weights add up
                // to 1.
                cs.ToDeviceComponents(op.ColorComponents, 0, m_TempColor, 0);

                // If the device type is none of RGB, CMYK or Gray, co[0] stays 0.
                double[] co = new double[1];
                if (cs.DeviceType == PdfColorSpaceType.Rgb)
                {
                    co[0] = 0.21 * m_TempColor[0] + 0.72 * m_TempColor[1] + 0.07 * m_TempColor[2];
                }
                else if (cs.DeviceType == PdfColorSpaceType.Cmyk)
                {
                    double r = 0, g = 0, b = 0;
                    PdfColorUtility.ConvertCmykToRgb(m_TempColor, 0, ref r, ref g, ref b);
                    co[0] = 0.21 * r + 0.72 * g + 0.07 * b;
                }
                else if (cs.DeviceType == PdfColorSpaceType.Gray)
                {
                    co[0] = m_TempColor[0];
                }

                // The single-component SC matches the DeviceGray space that the rewritten CS
                // selected.
                input = new PdfSetStrokeColorOperator(co);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetFillColor)
            {
                PdfSetFillColorOperator op = (input as PdfSetFillColorOperator);
                PdfColorSpace cs = m_FillCS[m_FillCS.Count - 1];

                cs.ToDeviceComponents(op.ColorComponents, 0, m_TempColor, 0);

                double[] co = new double[1];
                if (cs.DeviceType == PdfColorSpaceType.Rgb)
                {
                    co[0] = 0.21 * m_TempColor[0] + 0.72 * m_TempColor[1] + 0.07 * m_TempColor[2];
                }
                else if (cs.DeviceType == PdfColorSpaceType.Cmyk)
                {
                    double r = 0, g = 0, b = 0;
                    PdfColorUtility.ConvertCmykToRgb(m_TempColor, 0, ref r, ref g, ref b);
                    co[0] = 0.21 * r + 0.72 * g + 0.07 * b;
                }
                else if (cs.DeviceType == PdfColorSpaceType.Gray)
                {
                    co[0] = m_TempColor[0];
                }

                input = new PdfSetFillColorOperator(co);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetStrokeColorN)
            {
                PdfSetStrokeColorNOperator op = (input as PdfSetStrokeColorNOperator);
                PdfColorSpace cs = m_StrokeCS[m_StrokeCS.Count - 1];

                // With a Pattern space the SCN operator is left untouched, as its operand names a
                // pattern.
                if (cs.Type != PdfColorSpaceType.Pattern)
                {
                    cs.ToDeviceComponents(op.ColorComponents, 0, m_TempColor, 0);

                    double[] co = new double[1];
                    if (cs.DeviceType == PdfColorSpaceType.Rgb)
                    {
                        co[0] = 0.21 * m_TempColor[0] + 0.72 * m_TempColor[1] + 0.07 * m_TempColor[2];
                    }
                    else if (cs.DeviceType == PdfColorSpaceType.Cmyk)
                    {
                        double r = 0, g = 0, b = 0;
                        PdfColorUtility.ConvertCmykToRgb(m_TempColor, 0, ref r, ref g, ref b);
                        co[0] = 0.21 * r + 0.72 * g + 0.07 * b;
                    }
                    else if (cs.DeviceType == PdfColorSpaceType.Gray)
                    {
                        co[0] = m_TempColor[0];
                    }

                    // The gray result is emitted as SC rather than SCN. One component is enough
                    // for DeviceGray.
                    input = new PdfSetStrokeColorOperator(co);
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.SetFillColorN)
            {
                PdfSetFillColorNOperator op = (input as PdfSetFillColorNOperator);
                PdfColorSpace cs = m_FillCS[m_FillCS.Count - 1];

                if (cs.Type != PdfColorSpaceType.Pattern)
                {
                    cs.ToDeviceComponents(op.ColorComponents, 0, m_TempColor, 0);

                    double[] co = new double[1];
                    if (cs.DeviceType == PdfColorSpaceType.Rgb)
                    {
                        co[0] = 0.21 * m_TempColor[0] + 0.72 * m_TempColor[1] + 0.07 * m_TempColor[2];
                    }
                    else if (cs.DeviceType == PdfColorSpaceType.Cmyk)
                    {
                        double r = 0, g = 0, b = 0;
                        PdfColorUtility.ConvertCmykToRgb(m_TempColor, 0, ref r, ref g, ref b);
                        co[0] = 0.21 * r + 0.72 * g + 0.07 * b;
                    }
                    else if (cs.DeviceType == PdfColorSpaceType.Gray)
                    {
                        co[0] = m_TempColor[0];
                    }

                    input = new PdfSetFillColorOperator(co);
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.SetCmykStroke)
            {
                PdfSetCmykStrokeOperator sop = (input as PdfSetCmykStrokeOperator);
                // K carries its four components as separate properties. They are packed into an
                // array so that the shared CMYK-to-RGB helper can read them from index 0.
                double[] cp = new double[4] { sop.C, sop.M, sop.Y, sop.K };
                double r = 0, g = 0, b = 0;
                PdfColorUtility.ConvertCmykToRgb(cp, 0, ref r, ref g, ref b);
                double gr = 0.21 * r + 0.72 * g + 0.07 * b;

                // K also selects DeviceCMYK, so the stack records that space even though G is
                // emitted. A later SC taken from the source is then read as CMYK.
                m_StrokeCS[m_StrokeCS.Count - 1] = new PdfCmykColorSpace();
                input = new PdfSetGrayStrokeOperator(gr);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetCmykFill)
            {
                PdfSetCmykFillOperator sop = (input as PdfSetCmykFillOperator);
                double[] cp = new double[4] { sop.C, sop.M, sop.Y, sop.K };
                double r = 0, g = 0, b = 0;
                PdfColorUtility.ConvertCmykToRgb(cp, 0, ref r, ref g, ref b);
                double gr = 0.21 * r + 0.72 * g + 0.07 * b;

                m_FillCS[m_FillCS.Count - 1] = new PdfCmykColorSpace();
                input = new PdfSetGrayFillOperator(gr);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetRgbStroke)
            {
                PdfSetRgbStrokeOperator sop = (input as PdfSetRgbStrokeOperator);
                // RGB operands are weighted directly. For example, rg 0 1 0 gives 0.72.
                double gr = 0.21 * sop.R + 0.72 * sop.G + 0.07 * sop.B;

                // rg and RG select DeviceRGB, and the stack records it in the same way as for K.
                m_StrokeCS[m_StrokeCS.Count - 1] = new PdfRgbColorSpace();
                input = new PdfSetGrayStrokeOperator(gr);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetRgbFill)
            {
                PdfSetRgbFillOperator sop = (input as PdfSetRgbFillOperator);
                double gr = 0.21 * sop.R + 0.72 * sop.G + 0.07 * sop.B;

                m_FillCS[m_FillCS.Count - 1] = new PdfRgbColorSpace();
                input = new PdfSetGrayFillOperator(gr);
            }
            else if (input.Type == PdfContentStreamOperatorType.SetGrayStroke)
            {
                // G only needs its space recorded. Its operator is already gray and goes out
                // unchanged.
                m_StrokeCS[m_StrokeCS.Count - 1] = new PdfGrayColorSpace();
            }
            else if (input.Type == PdfContentStreamOperatorType.SetGrayFill)
            {
                m_FillCS[m_FillCS.Count - 1] = new PdfGrayColorSpace();
            }
            else if (input.Type == PdfContentStreamOperatorType.BeginImageData)
            {
                PdfBeginImageDataOperator sop = (input as PdfBeginImageDataOperator);
                // The inline image's own dictionary gives its colour space. Images that are
                // already gray, or that have no data, are left alone.
                PdfColorSpace cs = PdfColorSpace.CreateFromCosColorSpace(sop.ImageDictionary[PdfNames.ColorSpace]);
                if (cs != null && cs.Type != PdfColorSpaceType.Gray && sop.ImageData != null)
                {
                    // The inline data is copied into a new stream that carries the image
                    // dictionary's entries. This lets the inline image go through the same
                    // conversion path as an XObject.
                    PdfCosStream imageStream = new PdfCosStream(sop.ImageDictionary.Items);
                    imageStream.InternalStream = new PdfBlockStream();
                    imageStream.InternalStream.Write(sop.ImageData, 0, sop.ImageData.Length);

                    // Passing false keeps the result unfiltered, since the bytes are put straight
                    // back into the operator.
                    PdfCosStream pis = this.ConvertImageToGray(imageStream, cs, false);

                    // The decoded bytes replace the inline data. They hold one byte per pixel.
                    sop.ImageData = (pis.DecodedStream as PdfBlockStream).ToArray();
                    // The dictionary now names DeviceGray and 8 bits, so it must be updated together
                    // with the new data for the two to match.
                    sop.ImageDictionary[PdfNames.ColorSpace] = pis[PdfNames.ColorSpace];
                    sop.ImageDictionary[PdfNames.BitsPerComponent] = pis[PdfNames.BitsPerComponent];
                }
            }
            else if (input.Type == PdfContentStreamOperatorType.DisplayXObject)
            {
                PdfDisplayImageXObjectOperator sop = (input as PdfDisplayImageXObjectOperator);
                if (sop != null)
                {
                    // The image is found by name in the /XObject dictionary of the current
                    // container's /Resources. If any step of the lookup fails, the operator passes
                    // through without a change.
                    PdfCosDictionary resources = Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
                    if (resources != null)
                    {
                        PdfCosDictionary xobjs = resources[PdfNames.XObject] as PdfCosDictionary;
                        if (xobjs != null)
                        {
                            PdfCosStream imageStream = xobjs[sop.ImageID] as PdfCosStream;
                            if (imageStream != null)
                            {
                                PdfColorSpace cs = PdfColorSpace.CreateFromCosColorSpace(imageStream[PdfNames.ColorSpace]);
                                if (cs != null && cs.Type != PdfColorSpaceType.Gray)
                                {
                                    // Passing true makes the new stream Flate-encoded before it is
                                    // stored in the resources.
                                    PdfCosStream pis = this.ConvertImageToGray(imageStream, cs, true);
                                    // The dictionary entry itself is replaced, so every later Do
                                    // that names this image in the same resources draws the gray
                                    // stream.
                                    xobjs[sop.ImageID] = pis;
                                }
                            }
                        }
                    }
                }
            }

            // Each input operator yields exactly one output operator, either the original or its
            // rewritten replacement.
            output.Add(input);
        }

        protected override void Setup()
        {
            // A page starts from the initial graphics state, so the stacks hold only gray again. A
            // nested form or pattern goes on from the state where it is drawn, saved as by q;
            // CleanUp restores that state after it, as a form's colour spaces do not outlast it.
            if (transformedStreams.Count == 1)
            {
                m_StrokeCS = new List<PdfColorSpace> { new PdfGrayColorSpace() };
                m_FillCS = new List<PdfColorSpace> { new PdfGrayColorSpace() };
            }
            else
            {
                m_StrokeCS.Add(m_StrokeCS[m_StrokeCS.Count - 1]);
                m_FillCS.Add(m_FillCS[m_FillCS.Count - 1]);
            }
        }

        protected override void CleanUp()
        {
            PdfCosDictionary resources = Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
            // After a nested form or pattern, the state saved when it started is restored.
            if (transformedStreams.Count > 0)
            {
                // This pops the entry pushed by Setup, so the stacks come back to the depth they
                // had before the stream started.
                m_StrokeCS.RemoveAt(m_StrokeCS.Count - 1);
                m_FillCS.RemoveAt(m_FillCS.Count - 1);
            }
        }

        /// <summary>
        /// Indexed images keep their sample data and only get a new palette. Every other image is
        /// decoded and re-encoded as DeviceGray. The stream returned by the indexed branch is the
        /// one that was passed in.
        /// </summary>
        private PdfCosStream ConvertImageToGray(PdfCosStream stream, PdfColorSpace cs, bool isWriteout)
        {
            if (cs.Type == PdfColorSpaceType.Indexed)
            {
                PdfIndexedColorSpace ics = (cs as PdfIndexedColorSpace);
                // Palettes whose base is already gray are not changed.
                if (ics.BaseColorSpace.DeviceType != PdfColorSpaceType.Gray)
                {
                    ics.Init();
                    byte[] rgb = ics.RgbColorTable;
                    // The RGB table holds three bytes per palette entry, so a 256-entry palette is
                    // a 768-byte table.
                    int rgbCount = rgb.Length / 3;

                    byte[] gray = new byte[rgbCount];
                    for (int i = 0; i < rgbCount; i++)
                    {
                        // Each entry becomes one weighted byte, and adding 0.5 before the cast
                        // rounds it. For example, (200, 100, 50) gives 42 + 72 + 3.5 = 117.5,
                        // which rounds to 118.
                        gray[i] = (byte)(0.21 * rgb[3 * i] + 0.72 * rgb[3 * i + 1] + 0.07 * rgb[3 * i + 2] + 0.5);
                    }

                    //update color space to DeviceGray
                    ics.BaseColorSpace = new PdfGrayColorSpace();
                    // The gray table has one byte per entry, matching the new gray base. Sample
                    // indices therefore still point to the same entries.
                    ics.ColorTable = gray;
                }
            }
            else
            {
                // The decoded image supplies the width, height, colour space and sample stream
                // that ConvertColorSpaceToGray reads.
                PdfVisualImage vi = PdfImageDecoder.ShowTemplate(stream, true);

                stream = this.ConvertColorSpaceToGray(vi, isWriteout);
            }

            return stream;
        }

        /// <summary>
        /// Produces one byte per pixel, row by row, with width and height taken from the decoded
        /// image. Samples at 1, 2, 4 or 16 bits per component are widened to 8 bits first, so every
        /// depth is converted.
        /// </summary>
        private PdfCosStream ConvertColorSpaceToGray(PdfVisualImage imgToUpdate, bool converOutput)
        {
            // Widening happens first, so the bit depth checked below comes after widening.
            WidenSamplesTo8Bits(imgToUpdate);
            PdfBlockStream updatedImageStream = new PdfBlockStream();

            // This holds the number of components per pixel, which sets how many bytes each pixel
            // takes in a row.
            int sourceCS = imgToUpdate.ColorSpace.ColorComponentCount;
            int sourceWidth = imgToUpdate.Width;
            int sourceHeight = imgToUpdate.Height;

            bool isSourceRgb = imgToUpdate.ColorSpace.Type == PdfColorSpaceType.Rgb;

            // Pixels are converted only when the image has 8 bits per component.
            if (imgToUpdate.BitsPerComponent == 8)
            {
                double[] sourcePx = new double[sourceCS];

                double r = 0, g = 0, b = 0, gr = 0;

                // One row of samples is read at a time. For example, a 100-pixel-wide RGB image
                // gives a 300-byte buffer.
                byte[] dataRow = new byte[imgToUpdate.Width * sourceCS];

                for (int row = 0; row < sourceHeight; row++)
                {
                    imgToUpdate.ImageStream.Read(dataRow, 0, dataRow.Length);

                    for (int col = 0; col < sourceWidth; col++)
                    {
                        if (isSourceRgb)
                        {
                            // RGB bytes are weighted directly in the 0 to 255 range, so no scaling
                            // is needed. The result is rounded to the nearest byte.
                            gr = 0.21 * dataRow[col * 3] + 0.72 * dataRow[col * 3 + 1] + 0.07 * dataRow[col * 3 + 2];

                            updatedImageStream.WriteByte((byte)(gr + 0.5));
                        }
                        else
                        {
                            //norm
                            for (int i = 0; i < sourceCS; i++)
                            {
                                // Other spaces take components in the range 0 to 1. For example, a
                                // byte of 255 becomes 1.0 before conversion.
                                sourcePx[i] = ((double)dataRow[col * sourceCS + i]) / 255.0;
                            }

                            imgToUpdate.ColorSpace.ToDeviceComponents(sourcePx, 0, m_TempColor, 0);

                            if (imgToUpdate.ColorSpace.DeviceType == PdfColorSpaceType.Rgb)
                            {
                                gr = 0.21 * m_TempColor[0] + 0.72 * m_TempColor[1] + 0.07 * m_TempColor[2];
                            }
                            else if (imgToUpdate.ColorSpace.DeviceType == PdfColorSpaceType.Cmyk)
                            {
                                PdfColorUtility.ConvertCmykToRgb(m_TempColor, 0, ref r, ref g, ref b);
                                gr = 0.21 * r + 0.72 * g + 0.07 * b;
                            }
                            else if (imgToUpdate.ColorSpace.DeviceType == PdfColorSpaceType.Gray)
                            {
                                gr = m_TempColor[0];
                            }

                            // The gray value in the range 0 to 1 is scaled back to a byte and
                            // rounded. For example, 0.5 gives 128.
                            updatedImageStream.WriteByte((byte)(gr * 255.0 + 0.5));
                        }
                    }
                }
            }

            // The stream is rewound so that the Flate encoding, or whatever reads the raw stream
            // later, starts from the first byte.
            updatedImageStream.Position = 0;

            // The new dictionary is built from scratch. Keys of the source image that are not set
            // here do not carry over.
            PdfCosStream pis = new PdfCosStream();
            pis[PdfNames.Type] = PdfNames.XObject;
            pis[PdfNames.Subtype] = PdfNames.Image;
            pis[PdfNames.Width] = new PdfCosNumber(imgToUpdate.Width);
            pis[PdfNames.Height] = new PdfCosNumber(imgToUpdate.Height);

            pis[PdfNames.ColorSpace] = PdfNames.DeviceGray;
            // The output always names DeviceGray at 8 bits per component, matching the one byte
            // per pixel written above.
            pis[PdfNames.BitsPerComponent] = new PdfCosNumber(8);
            if (converOutput)
            {
                pis[PdfNames.Filter] = PdfNames.FlateDecode;
                pis.InternalStream = StreamFilters.FlateEncode(updatedImageStream);
            }
            else
            {
                pis.InternalStream = updatedImageStream;
            }

            return pis;
        }
        #endregion

        #region "Variables"

        /// <summary>
        /// This is the stroke colour space stack, and its top is the current stroke space. Entries
        /// are added by q and by Setup, and removed by Q and by CleanUp.
        /// </summary>
        List<PdfColorSpace> m_StrokeCS;
        /// <summary>
        /// This is the fill colour space stack. It follows the same rules as the stroke stack.
        /// </summary>
        List<PdfColorSpace> m_FillCS;

        double[] m_TempColor;

        /// <summary>
        /// This maps each container to the colour spaces already resolved from its resource names,
        /// keyed by the name used in the content stream.
        /// </summary>
        Dictionary<PdfContentStreamContainer, Dictionary<PdfCosName, PdfColorSpace>> m_FontInitialized;
        #endregion
    }
}
