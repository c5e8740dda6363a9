using System;
using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Filters;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Redaction;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Represents a graphics content stream processor that performs text redaction by discarding text showing operators, image redaction by replacing images with filled rectangles and moves all other operators into new content stream.
    /// </summary>
    internal class ContentStreamRedactor : StyledTextFragmentParser
    {
        private PdfContentStreamOperatorType m_lastOperatorType;
        private byte[] m_buffer;
        private PdfBlockStream m_outputStream;

        internal ContentStreamRedactor()
        {
            m_outputStream = new PdfBlockStream();
            m_buffer = new byte[16384];
        }

        internal ContentStreamRedactor(PdfGraphicsState graphicsState) : base(graphicsState)
        {
            m_outputStream = new PdfBlockStream();
            m_buffer = new byte[16384];
        }

        internal PdfBlockStream LoadPane
        {
            get { return m_outputStream; }
            set { m_outputStream = value; }
        }

        public override void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            // Captured before the base call because the copy below replays exactly this operator's
            // source bytes.
            long operatorLength = operatorEndIndex - operatorStartIndex;

            // These show operators go through the base class, which reaches NavigateGroup to split
            // or copy the text.
            if (op == PdfContentStreamOperatorType.ShowText || op == PdfContentStreamOperatorType.ShowText3 || op == PdfContentStreamOperatorType.ShowText4)
            {
                base.HandleOperator(op, doubleOperands, objectOperands);
            }
            else if (op == PdfContentStreamOperatorType.ShowText2)
            {
                // TJ arrays are rebuilt here so adjustments between strings carry over to the
                // split result.
                ProcessTextArray(graphicsState.Peek(), context as ContentParseState, objectOperands[0] as PdfCosArray);
            }
            else if (op == PdfContentStreamOperatorType.DisplayXObject)
            {
                ContentParseState scope = context as ContentParseState;

                PdfCosDictionary resources = scope.OrderContext;
                PdfCosName name = objectOperands[0] as PdfCosName;

                PdfCosStream xObjectStream = FindXObjectInResources(resources, name);

                if (xObjectStream != null)
                {
                    string subtype = xObjectStream.GetKeyValueAsString("/Subtype", "");

                    if (subtype == "/Image")
                    {
                        RedactImage(graphicsState.Peek(), context as RedactionScope, xObjectStream);

                        // The Do operator is written back after the XObject is changed in place,
                        // so the page still paints the redacted object; XObjects that are missing
                        // or of other subtypes are dropped from the output.
                        PdfSyntaxWriter.WriteText(m_outputStream, name.Value + " Do\n");
                    }
                    else if (subtype == "/Form")
                    {
                        RedactForm(graphicsState.Peek(), context as RedactionScope, xObjectStream);

                        PdfSyntaxWriter.WriteText(m_outputStream, name.Value + " Do\n");
                    }
                }
            }
            else
            {
                base.HandleOperator(op, doubleOperands, objectOperands);

                // Every other operator is copied byte for byte from the source stream in chunks of
                // at most the buffer size.
                logID.Stream.Position = operatorStartIndex;

                while (operatorLength > 0)
                {
                    int readCount = (int)Math.Min(operatorLength, m_buffer.Length);
                    // Read may return fewer bytes than asked, so the remaining length shrinks by
                    // what was actually read.
                    readCount = logID.Stream.Read(m_buffer, 0, readCount);
                    m_outputStream.Write(m_buffer, 0, readCount);
                    operatorLength -= readCount;
                }
            }

            m_lastOperatorType = op;
        }

        /// <summary>
        /// Processes a text showing operator, writing the text without the redacted glyphs or copying the operator unchanged.
        /// </summary>
        /// <param name="graphicsState">The graphics state.</param>
        /// <param name="scope">The content scope.</param>
        /// <param name="textOperand">The text operand.</param>
        /// <param name="operatorType">The operator type.</param>
        protected internal override void NavigateGroup(PdfGraphicsState graphicsState, ContentParseState scope, PdfCosString textOperand, PdfContentStreamOperatorType operatorType)
        {
            // A null result means no glyph fell in a text redaction area, so the original operator
            // is copied unchanged.
            PdfCosArray splittedTextOperand = SplitText(graphicsState, scope, textOperand, 0);

            if (splittedTextOperand != null)
            {
                SaveContext writer = new SaveContext(0, m_outputStream, new PdfNoSecurityHandler(), false);
                splittedTextOperand.Save(writer, 0);
                PdfSyntaxWriter.WriteText(m_outputStream, "TJ\n");
            }
            else
            {
                logID.Stream.Position = operatorStartIndex;

                long operatorLength = operatorEndIndex - operatorStartIndex;

                while (operatorLength > 0)
                {
                    int readCount = (int)Math.Min(operatorLength, m_buffer.Length);
                    readCount = logID.Stream.Read(m_buffer, 0, readCount);
                    m_outputStream.Write(m_buffer, 0, readCount);
                    operatorLength -= readCount;
                }
            }
        }

        private void ProcessTextArray(PdfGraphicsState graphicsState, ContentParseState scope, PdfCosArray textArray)
        {
            // A leading newline keeps the rebuilt TJ separated from the operands that come before
            // it.
            PdfSyntaxWriter.WriteText(m_outputStream, "\n");

            PdfCosArray splittedTextOperand = new PdfCosArray();

            double moveX = 0;

            for (int i = 0; i < textArray.Length; i++)
            {
                PdfCosString text = textArray[i] as PdfCosString;

                if (text != null)
                {
                    PdfCosArray array = SplitText(graphicsState, scope, text, moveX);

                    if (array != null)
                    {
                        for (int j = 0; j < array.Length; j++)
                        {
                            splittedTextOperand.Add(array[j]);
                        }
                    }
                    else
                    {
                        splittedTextOperand.Add(text);
                    }
                }
                else
                {
                    splittedTextOperand.Add(textArray[i]);
                    PdfCosNumber moveXNumber = textArray[i] as PdfCosNumber;

                    if (moveXNumber != null)
                    {
                        // The last number before a string is passed as that string's starting
                        // offset to SplitText.
                        moveX = moveXNumber.Value;
                    }
                }
            }

            SaveContext writer = new SaveContext(0, m_outputStream, new PdfNoSecurityHandler(), false);
            splittedTextOperand.Save(writer, 0);
            PdfSyntaxWriter.WriteText(m_outputStream, "TJ\n");
        }

        private PdfCosArray SplitText(PdfGraphicsState graphicsState, ContentParseState scope, PdfCosString textOperand, double startX)
        {
            PdfCosArray result = null;

            byte[] textBytes = textOperand.BinaryValue;

            RedactionScope redactScope = scope as RedactionScope;

            // Text in fonts with no decoder or no metrics is never split and is copied whole.
            if (scope.FormatCondition.ContainsKey(graphicsState.FontDictionary))
            {
                FontTextDecoder decoder = scope.FormatCondition[graphicsState.FontDictionary];
                List<PdfTextGlyph> glyphs = decoder.DecodeGlyphs(textBytes);

                for (int i = 0; i < glyphs.Count; i++)
                {
                    glyphs[i].GlyphCorners[0].X = startX;
                }

                PdfTextFragment textFragment = new PdfTextFragment();
                textFragment.FontSize = graphicsState.FontSize;
                textFragment.Glyphs = new PdfTextGlyphCollection(glyphs);

                if (scope.CloseDialog.ContainsKey(graphicsState.FontDictionary))
                {
                    PdfFontMetrics fontMetric = scope.CloseDialog[graphicsState.FontDictionary];
                    CleanStore(textFragment, graphicsState, fontMetric, null);

                    // Zero-code space glyphs are removed from the fragment after layout; this is
                    // backwards so removal does not shift indexes still to be checked.
                    for (int i = textFragment.Glyphs.Count - 1; i >= 0; i--)
                    {
                        if (textFragment.Glyphs[i].DisconnectEditor == 0 && textFragment.Glyphs[i].Text == " ")
                        {
                            textFragment.Glyphs.DisableActivator(i);
                        }
                    }

                    // Stored as pairs (start, count) of consecutive redacted glyphs, e.g. glyphs
                    // 3,4,5 and 9 give [3,3,9,1].
                    List<int> redactIndexes = new List<int>();

                    for (int j = 0; j < glyphs.Count; j++)
                    {
                        for (int i = 0; i < redactScope.ClearPartition.Count; i++)
                        {
                            if ((redactScope.DisableView[i] & PdfContentRedactType.Text) != 0 && ContentStreamBuilder.PolygonOverlapsRectangle(redactScope.ClearPartition[i], glyphs[j].GlyphCorners))
                            {
                                if (redactIndexes.Count == 0)
                                {
                                    redactIndexes.Add(j);
                                    redactIndexes.Add(1);
                                    // One matching area is enough; the break stops a glyph from
                                    // being counted twice.
                                    break;
                                }
                                else
                                {
                                    int count = redactIndexes.Count;

                                    if (redactIndexes[count - 2] + redactIndexes[count - 1] == j)
                                    {
                                        redactIndexes[count - 1] = redactIndexes[count - 1] + 1;
                                        break;
                                    }
                                    else
                                    {
                                        redactIndexes.Add(j);
                                        redactIndexes.Add(1);
                                        break;
                                    }
                                }
                            }
                        }
                    }

                    if (redactIndexes.Count > 0)
                    {
                        result = new PdfCosArray();

                        PdfCosString text = null;
                        List<byte> textList = new List<byte>();
                        double width = 0;

                        int lastIndex = 0;

                        for (int k = 0; k < redactIndexes.Count; k += 2)
                        {
                            int index = redactIndexes[k];
                            int gCount = redactIndexes[k + 1];

                            //get text before index
                            textList.Clear();

                            for (int i = lastIndex; i < index; i++)
                            {
                                // A glyph's code is QuoteOptions bytes long and is written high
                                // byte first, e.g. 2 bytes of 0x1234 give 0x12 then 0x34.
                                int moveBy = (glyphs[i].QuoteOptions - 1) * 8;

                                for (int j = 0; j < glyphs[i].QuoteOptions; j++)
                                {
                                    textList.Add((byte)((glyphs[i].DisconnectEditor >> moveBy) & 0xFF));
                                    moveBy -= 8;
                                }
                            }

                            if (textList.Count > 0)
                            {
                                text = new PdfCosString();
                                text.BinaryValue = textList.ToArray();
                                result.Add(text);
                            }

                            //remove redacted glyphs
                            width = 0;

                            for (int i = index; i < index + gCount; i++)
                            {
                                width += glyphs[i].Width;
                            }

                            if (width > 0)
                            {
                                // The removed glyphs become a TJ adjustment in thousandths of text
                                // space, so the kept text keeps its position: width 6 at size 12
                                // gives -500.
                                PdfCosNumber space = new PdfCosNumber(-width * 1000.0 / graphicsState.FontSize);
                                result.Add(space);
                            }

                            lastIndex = index + gCount;
                        }

                        width = 0;
                        textList.Clear();

                        for (int i = lastIndex; i < glyphs.Count; i++)
                        {
                            int moveBy = (glyphs[i].QuoteOptions - 1) * 8;

                            for (int j = 0; j < glyphs[i].QuoteOptions; j++)
                            {
                                textList.Add((byte)((glyphs[i].DisconnectEditor >> moveBy) & 0xFF));
                                moveBy -= 8;
                            }
                        }

                        if (textList.Count > 0)
                        {
                            text = new PdfCosString();
                            text.BinaryValue = textList.ToArray();
                            result.Add(text);
                        }
                    }
                }
            }

            return result;
        }

        private void RedactImage(PdfGraphicsState graphicsState, RedactionScope scope, PdfCosStream imageStream)
        {
            #region Transform redact areas to user space

            // Corners of the unit square, which is where the CTM maps an image.
            PdfPoint[] imageBData = new PdfPoint[4];

            imageBData[0] = new PdfPoint(0, 0);
            imageBData[1] = new PdfPoint(1, 0);
            imageBData[2] = new PdfPoint(1, 1);
            imageBData[3] = new PdfPoint(0, 1);

            PdfPoint[] redactPointsUser = imageBData;

            graphicsState.CTM.TransformPoints(redactPointsUser);

            #endregion Transform redact areas to user space

            PdfVisualImage image = null;

            for (int i = 0; i < scope.ClearPartition.Count; i++)
            {
                if ((scope.DisableView[i] & PdfContentRedactType.Image) != 0)
                {
                    // Only areas marked for image redaction are intersected; the clipped polygon
                    // is mapped back into unit image space.
                    PdfPoint[] intersectPointsUser = scope.ClearPartition[i].Transform(redactPointsUser);

                    if (intersectPointsUser != null && intersectPointsUser.Length > 0)
                    {
                        graphicsState.CTM.InverseTransformPoints(intersectPointsUser);

                        if (image == null)
                        {
                            // The image is decoded once, on the first hit, and shared by all later
                            // areas; JPEG 2000 images return unchanged.
                            image = PdfImageDecoder.ShowTemplate(imageStream, true);

                            if (image.ImageFormat == PdfVisualImageFormat.Jpeg2000)
                            {
                                return;
                            }
                        }

                        double h0 = image.Height - 1;
                        double h1 = 0;

                        double w0 = image.Width - 1;
                        double w1 = 0;

                        //assumes rectangle or parallelogram
                        for (int j = 0; j < intersectPointsUser.Length; j++)
                        {
                            //flip point

                            intersectPointsUser[j].X = (int)(intersectPointsUser[j].X * (image.Width - 1) + 0.5);
                            intersectPointsUser[j].X = intersectPointsUser[j].X < 0 ? 0 : intersectPointsUser[j].X > (image.Width - 1) ? (image.Width - 1) : intersectPointsUser[j].X;
                            // Y is flipped because unit space grows upward while image rows grow
                            // downward; both axes are rounded and clamped to the pixel range.
                            intersectPointsUser[j].Y = (int)((1 - intersectPointsUser[j].Y) * (image.Height - 1) + 0.5);
                            intersectPointsUser[j].Y = intersectPointsUser[j].Y < 0 ? 0 : intersectPointsUser[j].Y > (image.Height - 1) ? (image.Height - 1) : intersectPointsUser[j].Y;

                            if (intersectPointsUser[j].X < w0)
                            {
                                w0 = intersectPointsUser[j].X;
                            }

                            if (intersectPointsUser[j].X > w1)
                            {
                                w1 = intersectPointsUser[j].X;
                            }

                            if (intersectPointsUser[j].Y < h0)
                            {
                                h0 = intersectPointsUser[j].Y;
                            }

                            if (intersectPointsUser[j].Y > h1)
                            {
                                h1 = intersectPointsUser[j].Y;
                            }
                        }

                        // Equal diagonal spans are treated as an axis-aligned box and filled
                        // directly; if it covers every pixel the whole image is cleared.
                        if (intersectPointsUser.Length == 4 && Math.Abs(intersectPointsUser[0].X - intersectPointsUser[2].X) == Math.Abs(intersectPointsUser[1].X - intersectPointsUser[3].X) && Math.Abs(intersectPointsUser[0].Y - intersectPointsUser[2].Y) == Math.Abs(intersectPointsUser[1].Y - intersectPointsUser[3].Y))
                        {
                            if (w0 == 0 && w1 == (image.Width - 1) && h0 == 0 && h1 == (image.Height - 1))
                            {
                                image.TestPciture();
                            }
                            else
                            {
                                image.PrintMethod((int)w0, (int)h0, (int)w1, (int)h1);
                            }
                        }
                        else
                        {
                            // One slot per scan line from h0 to h1, each holding the left and
                            // right x of the polygon on that row.
                            int[][] segments = new int[(int)(h1 - h0 + 1)][];

                            for (int j = 0; j < intersectPointsUser.Length - 1; j++)
                            {
                                RasterizeEdge((int)intersectPointsUser[j].X, (int)intersectPointsUser[j].Y, (int)intersectPointsUser[j + 1].X, (int)intersectPointsUser[j + 1].Y, segments, (int)h0);
                            }

                            // Closing edge from the last point back to the first.
                            RasterizeEdge((int)intersectPointsUser[intersectPointsUser.Length - 1].X, (int)intersectPointsUser[intersectPointsUser.Length - 1].Y, (int)intersectPointsUser[0].X, (int)intersectPointsUser[0].Y, segments, (int)h0);

                            //rasterize
                            for (int j = 0; j < segments.Length; j++)
                            {
                                // Rows no edge crossed stay null and are skipped.
                                if (segments[j] != null)
                                {
                                    image.DisposeLine(segments[j][0], segments[j][1], j + (int)h0);
                                }
                            }
                        }
                    }
                }
            }

            if (image != null)
            {
                // An image mask is decoded inverted (1 paints), so it is inverted back before it is stored.
                if (image.IsImageMask)
                {
                    byte[] bits = (image.ImageStream as PdfMemoryStream).Buffer;
                    for (int i = 0; i < bits.Length; i++)
                    {
                        bits[i] = (byte)~bits[i];
                    }
                }

                // 1-bit images that came in CCITT-coded are re-encoded the same way; everything
                // else is stored Flate-compressed with the old decode parameters removed.
                if ((image.BitsPerComponent * (image.ColorSpace != null ? image.ColorSpace.ColorComponentCount : 1)) == 1)
                {
                    string filter = imageStream.GetKeyValueAsString("/Filter", "");

                    if (filter.IndexOf("CCITT") != -1 || filter.IndexOf("CCF") != -1)
                    {
                        CcittEncoder encoder = new CcittEncoder(image.Width, image.Height, image.ImageStream);
                        imageStream.InternalStream = encoder.Encode();
                        imageStream[PdfNames.Filter] = PdfNames.CCITTFaxDecode;
                    }
                    else
                    {
                        imageStream.InternalStream = StreamFilters.FlateEncode(image.ImageStream);
                        imageStream[PdfNames.Filter] = PdfNames.FlateDecode;
                        imageStream[PdfNames.DecodeParms] = null;
                    }
                }
                else
                {
                    imageStream.InternalStream = StreamFilters.FlateEncode(image.ImageStream);
                    imageStream[PdfNames.Filter] = PdfNames.FlateDecode;
                    imageStream[PdfNames.DecodeParms] = null;
                }
            }
        }

        /// <summary>
        /// Records, for each scan line crossed by an edge, the horizontal position of the edge.
        /// </summary>
        /// <param name="x0">The x0.</param>
        /// <param name="y0">The y0.</param>
        /// <param name="x1">The x1.</param>
        /// <param name="y1">The y1.</param>
        /// <param name="segments">The segments.</param>
        /// <param name="segmentOffset">The segment offset.</param>
        private void RasterizeEdge(int x0, int y0, int x1, int y1, int[][] segments, int segmentOffset)
        {
            int deltaX, deltaY, dx, dy, error, xStep, i;

            // Edges always run upward so the rows are written from y0 to y1.
            if (y0 > y1)
            {
                int tmp = y0;
                y0 = y1;
                y1 = tmp;
                tmp = x0;
                x0 = x1;
                x1 = tmp;
            }

            xStep = deltaX = ((dx = x1 - x0) > 0 ? 1 : -1);
            dy = y1 - y0;

            if (dy <= 0) //line parallel to x axis or point
            {
                // The first x recorded on a row opens the segment with -1 as the right end; a
                // second edge on the same row fills that end.
                if (segments[y1 - segmentOffset] == null)
                {
                    segments[y1 - segmentOffset] = new int[2];
                    segments[y1 - segmentOffset][0] = x0;
                    segments[y1 - segmentOffset][1] = -1;
                }
                else
                {
                    segments[y1 - segmentOffset][1] = x0;
                }

                return;
            }

            if ((deltaY = Math.Abs(dx)) == 0) //line parallel to y axis
            {
                for (i = dy; i > 0; i--)
                {
                    if (segments[y0 - segmentOffset + dy - i] == null)
                    {
                        segments[y0 - segmentOffset + dy - i] = new int[2];
                        segments[y0 - segmentOffset + dy - i][0] = x0;
                        segments[y0 - segmentOffset + dy - i][1] = -1;
                    }
                    else
                    {
                        segments[y0 - segmentOffset + dy - i][1] = x0;
                    }
                }

                return;
            }

            if (deltaY == dy) //line diagonal
            {
                for (i = dy; i > 0; i--)
                {
                    if (segments[y0 - segmentOffset + dy - i] == null)
                    {
                        segments[y0 - segmentOffset + dy - i] = new int[2];
                        segments[y0 - segmentOffset + dy - i][0] = x0;
                        segments[y0 - segmentOffset + dy - i][1] = -1;
                    }
                    else
                    {
                        segments[y0 - segmentOffset + dy - i][1] = x0;
                    }

                    x0 += xStep;
                }

                return;
            }

            // Per row x moves at most one step; the error term decides when.
            if (dy > deltaY) //slope < 1
            {
                if (dx >= 0)
                {
                    error = 0;
                }
                else
                {
                    error = -dy + 1;
                }

                for (i = dy; i > 0; i--)
                {
                    if (segments[y0 - segmentOffset + dy - i] == null)
                    {
                        segments[y0 - segmentOffset + dy - i] = new int[2];
                        segments[y0 - segmentOffset + dy - i][0] = x0;
                        segments[y0 - segmentOffset + dy - i][1] = -1;
                    }
                    else
                    {
                        segments[y0 - segmentOffset + dy - i][1] = x0;
                    }

                    if ((error += deltaY) > 0)
                    {
                        x0 += xStep;
                        error -= dy;
                    }
                }

                return;
            }

            //slope > 1
            int stepX = deltaY / dy * xStep;
            int stepError = deltaY % dy;

            if (dx >= 0)
            {
                error = 0;
            }
            else
            {
                error = -dy + 1;
            }

            for (i = dy; i > 0; i--)
            {
                if (segments[y0 - segmentOffset + dy - i] == null)
                {
                    segments[y0 - segmentOffset + dy - i] = new int[2];
                    segments[y0 - segmentOffset + dy - i][0] = x0;
                    segments[y0 - segmentOffset + dy - i][1] = -1;
                }
                else
                {
                    segments[y0 - segmentOffset + dy - i][1] = x0;
                }

                x0 += stepX;

                if ((error += stepError) > 0)
                {
                    x0 += xStep;
                    error -= dy;
                }
            }
        }

        private void RedactForm(PdfGraphicsState graphicsState, RedactionScope parentScope, PdfCosStream formStream)
        {
            PdfCosArray matrixArray = formStream[PdfNames.Matrix] as PdfCosArray;

            if (matrixArray != null)
            {
                PdfMatrix matrix = new PdfMatrix(matrixArray.ReadArrayData());

                // The graphics state is copied before applying the form matrix so the caller's CTM
                // stays as it was.
                graphicsState = new PdfGraphicsState(graphicsState);
                graphicsState.CTM.Multiply(matrix);
            }

            ContentStreamRedactor redactProcessor = new ContentStreamRedactor(graphicsState);
            RedactionScope scope = new RedactionScope(formStream);
            // The nested form is redacted against the same areas and types as its parent, then
            // written back Flate-compressed in place of its old data.
            scope.ClearPartition.AddRange(parentScope.ClearPartition);
            scope.DisableView.AddRange(parentScope.DisableView);
            redactProcessor.Context = scope;
            redactProcessor.LoadPane = new PdfBlockStream();
            redactProcessor.ParseContent(formStream.DecodedStream, true, true);
            // Rewound so CleanWindow reads the new content from the start.
            redactProcessor.LoadPane.Position = 0;
            formStream[PdfNames.Filter] = PdfNames.FlateDecode;
            formStream[PdfNames.DecodeParms] = null;
            formStream.InternalStream = StreamFilters.FlateEncode(redactProcessor.LoadPane);
        }
    }
}
