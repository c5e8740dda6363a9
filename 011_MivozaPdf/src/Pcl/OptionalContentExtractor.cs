using System;
using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Walks a page's content stream and copies out only the operators inside the optional-content
    /// block whose /Name equals JoinDirectory, prefixing the graphics and text state in effect when
    /// that block opens and collecting every resource the copied operators refer to into CopyView.
    /// </summary>
    internal class OptionalContentExtractor : PdfContentParser
    {
        #region private fields

        private string firstLine;
        /// <summary>
        /// Nesting depth of marked content inside the matched layer. Zero means outside it, and
        /// output is written only while it is above zero.
        /// </summary>
        private int childTimer;
        /// <summary>
        /// True between BT and ET, so the layer prologue knows whether it must reopen a text object
        /// and the closing code knows whether to emit ET.
        /// </summary>
        private bool valuesList;
        private SaveContext valuesPosition;
        private PdfBlockStream nextOutput;
        /// <summary>
        /// Resource dictionary for the extracted stream; each sub-dictionary below is stored under
        /// its standard key so the output can be used directly as a /Resources entry.
        /// </summary>
        private PdfCosDictionary userDataEnabled;

        private PdfCosDictionary childKeywords;
        private PdfCosDictionary cancelCache;
        private PdfCosDictionary pathDisposed;
        private PdfCosDictionary messageCollection;
        private PdfCosDictionary rootNames;
        private PdfCosDictionary wrapperToken;
        private PdfCosDictionary dataCount;

        #endregion

        #region constructor

        internal OptionalContentExtractor()
            : this(new PdfGraphicsState())
        {
        }

        internal OptionalContentExtractor(PdfGraphicsState travelAPI)
            : base(travelAPI)
        {
            nextOutput = new PdfBlockStream();
            // Serialiser for COS objects; it writes into nextOutput, so replacing OpenNode
            // afterwards does not redirect it.
            valuesPosition = new SaveContext(0, nextOutput, new PdfNoSecurityHandler(), false);
            childTimer = 0;
            valuesList = false;
            childKeywords = new PdfCosDictionary();
            cancelCache = new PdfCosDictionary();
            pathDisposed = new PdfCosDictionary();
            messageCollection = new PdfCosDictionary();
            rootNames = new PdfCosDictionary();
            wrapperToken = new PdfCosDictionary();
            dataCount = new PdfCosDictionary();
            userDataEnabled = new PdfCosDictionary();
            // The sub-dictionaries are shared by reference, so entries added while parsing show up
            // in CopyView without further copying.
            userDataEnabled[PdfNames.XObject] = childKeywords;
            userDataEnabled[PdfNames.Font] = cancelCache;
            userDataEnabled[PdfNames.ColorSpace] = pathDisposed;
            userDataEnabled[PdfNames.ExtGState] = messageCollection;
            userDataEnabled[PdfNames.Shading] = rootNames;
            userDataEnabled[PdfNames.Pattern] = wrapperToken;
            userDataEnabled[PdfNames.Properties] = dataCount;
        }

        #endregion

        #region internal properties

        internal string JoinDirectory
        {
            get { return firstLine; }
            set { firstLine = value; }
        }

        internal PdfBlockStream OpenNode
        {
            get { return nextOutput; }
            set { nextOutput = value; }
        }

        internal PdfCosDictionary CopyView
        {
            get { return userDataEnabled; }
            set { userDataEnabled = value; }
        }

        #endregion

        /// <summary>
        /// Updates the tracked graphics state for every operator, even outside the layer, so the
        /// state can be rebuilt when the layer starts. Operators seen while childTimer is above
        /// zero are written out again at the end of this method.
        /// </summary>
        public override void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            PdfGraphicsState graphicsState = this.graphicsState.Peek();

            if (op == PdfContentStreamOperatorType.SaveGraphicsState)
            {
                this.graphicsState.Push(new PdfGraphicsState(graphicsState));
            }
            else if (op == PdfContentStreamOperatorType.RestoreGraphicsState)
            {
                this.graphicsState.Pop();
            }
            else if (op == PdfContentStreamOperatorType.ConcatenateMatrix)
            {
                HandleConcatenateMatrix(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetLineWidth)
            {
                HandleSetLineWidth(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetLineCap)
            {
                HandleSetLineCap(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetLineJoin)
            {
                HandleSetLineJoin(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.DisplayXObject)
            {
                // XObjects and shadings are recorded only inside the layer, whereas fonts,
                // ExtGStates, colour spaces and patterns are recorded everywhere, because the
                // prologue may refer to state set before the layer began.
                if (childTimer > 0)
                {
                    PdfCosName idName = objectOperands[0] as PdfCosName;
                    PdfCosStream xobj = FindXObjectInResources(context as PdfCosDictionary, idName);

                    if (xobj != null)
                    {
                        childKeywords[idName] = xobj;
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.BeginText)
            {
                valuesList = true;
                // BT resets the text matrix to the identity in user space, which is kept here by
                // combining it with the current CTM.
                graphicsState.Tm = new PdfMatrix(graphicsState.CTM);
            }
            else if (op == PdfContentStreamOperatorType.EndText)
            {
                valuesList = false;
            }
            else if (op == PdfContentStreamOperatorType.SetTextRendering)
            {
                HandleSetTextRendering(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetTextMatrix)
            {
                HandleSetTextMatrix(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.MoveStartNextTextLine)
            {
                HandleMoveStartNextTextLine(graphicsState);
            }
            else if (op == PdfContentStreamOperatorType.MoveTextPosition)
            {
                HandleMoveTextPosition(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.MoveTextPositionSetLeading)
            {
                HandleMoveTextPositionSetLeading(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetTextFontAndSize)
            {
                PdfCosName fontName = objectOperands[0] as PdfCosName;
                PdfCosDictionary font = FindFontInResources(context as PdfCosDictionary, fontName);

                if (font != null)
                {
                    cancelCache[fontName] = font;
                }

                graphicsState.FontSize = doubleOperands[1];
                graphicsState.FontDictionaryID = fontName.Value;
            }
            else if (op == PdfContentStreamOperatorType.SetGraphicsState)
            {
                PdfCosName extGState = objectOperands[0] as PdfCosName;
                PdfCosDictionary extGStateDictionary = FindExtGStateInResources(context as PdfCosDictionary, extGState);

                if (extGStateDictionary != null)
                {
                    messageCollection[extGState] = extGStateDictionary;
                }
            }
            else if (op == PdfContentStreamOperatorType.SetStrokeColorSpace)
            {
                HandleSetStrokeColorSpace(graphicsState, context as PdfCosDictionary, objectOperands[0] as PdfCosName);
                PdfCosName colorSpace = objectOperands[0] as PdfCosName;
                graphicsState.StrokeColorSpaceID = colorSpace.Value;

                // The three device colour spaces are not resource names, so a lookup is made only
                // for named spaces.
                if (colorSpace.Value != "/DeviceRGB" && colorSpace.Value != "/DeviceCMYK" && colorSpace.Value != "/DeviceGray")
                {
                    PdfCosObject findColorSpace = FindColorSpaceInResources(context as PdfCosDictionary, colorSpace);

                    if (findColorSpace != null)
                    {
                        pathDisposed[colorSpace] = findColorSpace;
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.SetFillColorSpace)
            {
                HandleSetFillColorSpace(graphicsState, context as PdfCosDictionary, objectOperands[0] as PdfCosName);
                PdfCosName colorSpace = objectOperands[0] as PdfCosName;
                graphicsState.FillColorSpaceID = colorSpace.Value;

                if (colorSpace.Value != "/DeviceRGB" && colorSpace.Value != "/DeviceCMYK" && colorSpace.Value != "/DeviceGray")
                {
                    PdfCosObject findColorSpace = FindColorSpaceInResources(context as PdfCosDictionary, colorSpace);

                    if (findColorSpace != null)
                    {
                        pathDisposed[colorSpace] = findColorSpace;
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.SetShading)
            {
                if (childTimer > 0)
                {
                    PdfCosName shadingName = objectOperands[0] as PdfCosName;
                    PdfCosDictionary shading = FindShadingInResources(context as PdfCosDictionary, shadingName);

                    if (shading != null)
                    {
                        rootNames[shadingName] = shading;
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.BeginImage)
            {
                // Inline images are consumed here because their binary data is not tokenised. The
                // dictionary is rebuilt as BI ... ID, and the data is copied byte by byte when
                // inside the layer.
                PdfCosDictionary imageDict = logID.ParseDictionary(workBuffer, 0, 0);

                if (childTimer > 0)
                {
                    PdfSyntaxWriter.WriteText(nextOutput, "\nBI\n");
                    imageDict.SaveEntries(valuesPosition, 0);
                    PdfSyntaxWriter.WriteText(nextOutput, "\nID");
                }

                int ch = logID.Stream.ReadByte();

                if (childTimer > 0)
                {
                    nextOutput.WriteByte((byte)ch);
                }

                // A CR LF pair after ID counts as one separator, so both bytes are consumed before
                // the data starts.
                if (ch == '\r' && logID.Stream.Peek() == '\n')
                {
                    ch = logID.Stream.ReadByte();

                    if (childTimer > 0)
                    {
                        nextOutput.WriteByte((byte)ch);
                    }
                }

                long dataLength = 0;

                int width = imageDict.GetKeyValueAsInteger(PdfNames.W, 0);
                int height = imageDict.GetKeyValueAsInteger(PdfNames.H, 0);
                int bitsPerComponent = imageDict.GetKeyValueAsInteger("/BPC", 0);
                string colorSpace = imageDict.GetKeyValueAsString("/CS", "/Mask");

                // Where the size can be worked out, exactly that many bytes are copied, so an "EI"
                // inside the data cannot end the image early. For example, 10x4 RGB at 8 bits
                // gives 120 bytes, and 1-bit gray at width 10 and height 4 gives ((10+7)/8)*4 = 8
                // bytes. Other combinations fall back to scanning for EI.
                if (width != 0 && height != 0 && bitsPerComponent != 0)
                {
                    if (bitsPerComponent == 8)
                    {
                        switch (colorSpace)
                        {
                            case "/RGB":
                                dataLength = (long)width * height * 3;
                                break;

                            case "/CMYK":
                                dataLength = (long)width * height * 4;
                                break;

                            case "/Gray":
                                dataLength = (long)width * height;
                                break;
                        }
                    }

                    if (bitsPerComponent == 1)
                    {
                        if (colorSpace == "/Gray" || colorSpace == "/Mask")
                        {
                            dataLength = (((long)width + 7) / 8) * height;
                        }
                    }
                }

                if (dataLength > 0)
                {
                    // The buffer is capped at 64 KiB, so large images are read in pieces. A short
                    // read ends the copy instead of looping.
                    byte[] buffer = new byte[(int)Math.Min(dataLength, 65536L)];
                    long remaining = dataLength;

                    while (remaining > 0)
                    {
                        int count = logID.Stream.Read(buffer, 0, (int)Math.Min(remaining, (long)buffer.Length));

                        if (count <= 0)
                        {
                            break;
                        }

                        if (childTimer > 0)
                        {
                            nextOutput.Write(buffer, 0, count);
                        }

                        remaining -= count;
                    }
                }
                else
                {
                    ch = logID.Stream.ReadByte();

                    if (childTimer > 0)
                    {
                        nextOutput.WriteByte((byte)ch);
                    }
                }

                int prevCh = 0;

                while (ch != -1)
                {
                    if (ch == 'E')
                    {
                        ch = logID.Stream.ReadByte();

                        if (childTimer > 0)
                        {
                            nextOutput.WriteByte((byte)ch);
                        }

                        if (ch == 'I' && PdfSyntax.IsWhiteSpace(logID.Stream.Peek()) == true)
                        {
                            if (PdfSyntax.IsWhiteSpace(prevCh) || prevCh == '>' || prevCh == '~')
                            {
                                if (childTimer > 0)
                                {
                                    nextOutput.WriteByte((byte)'\n');
                                }

                                break;
                            }
                        }
                    }

                    prevCh = ch;
                    ch = logID.Stream.ReadByte();

                    if (childTimer > 0)
                    {
                        nextOutput.WriteByte((byte)ch);
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.SetStrokeColor)
            {
                HandleSetStrokeColor(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetStrokeColorN)
            {
                HandleSetStrokeColor(graphicsState, doubleOperands);

                if (objectOperands.Count > 0)
                {
                    PdfCosName colorName = objectOperands[0] as PdfCosName;
                    PdfCosDictionary pattern = FindPatternInResources(context as PdfCosDictionary, colorName);

                    if (pattern != null)
                    {
                        wrapperToken[colorName] = pattern;
                    }

                    graphicsState.StrokePatternColorID = colorName.Value;
                }
            }
            else if (op == PdfContentStreamOperatorType.SetFillColor)
            {
                HandleSetFillColor(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetFillColorN)
            {
                HandleSetFillColor(graphicsState, doubleOperands);

                if (objectOperands.Count > 0)
                {
                    PdfCosName colorName = objectOperands[0] as PdfCosName;
                    PdfCosDictionary pattern = FindPatternInResources(context as PdfCosDictionary, colorName);

                    if (pattern != null)
                    {
                        wrapperToken[colorName] = pattern;
                    }

                    graphicsState.FillPatternColorID = colorName.Value;
                }
            }
            else if (op == PdfContentStreamOperatorType.SetRgbStroke)
            {
                HandleSetRgbStroke(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetRgbFill)
            {
                HandleSetRgbFill(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetCmykStroke)
            {
                HandleSetCmykStroke(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetCmykFill)
            {
                HandleSetCmykFill(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetGrayStroke)
            {
                HandleSetGrayStroke(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetGrayFill)
            {
                HandleSetGrayFill(graphicsState, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.BeginMarkedContentPropertyList)
            {
                // Once inside the layer, any nested BDC raises the depth, whatever its tag.
                bool writeBlockID = childTimer > 0;
                PdfCosDictionary table = null;

                PdfCosName tag = objectOperands[0] as PdfCosName;
                PdfCosName propsName = objectOperands[1] as PdfCosName;

                if (propsName != null)
                {
                    table = FindPropertyInResources(context as PdfCosDictionary, propsName);
                }

                if (tag.Value == "/OC" && table != null)
                {
                    string bid = table.GetKeyValueAsString("/Name", "");
                    // A depth of zero here means the layer is starting. The full stack of saved
                    // states is replayed as "state; q" pairs, so a later Q inside the layer
                    // restores the same values it did in the page.
                    if (bid == firstLine)
                    {
                        writeBlockID = true;

                        if (childTimer == 0)
                        {
                            PdfSyntaxWriter.WriteText(nextOutput, "\n");

                            int graphicsStateCount = this.graphicsState.Count;
                            List<PdfGraphicsState> gsList = new List<PdfGraphicsState>();

                            // Popping reverses the stack, so inserting at index 0 gives gsList
                            // from the bottom to the top. The loop below pushes the states back in
                            // the same order.
                            while (this.graphicsState.Count > 0)
                            {
                                gsList.Insert(0, this.graphicsState.Pop());
                            }

                            // The top state is left out of this loop: it is written after the loop
                            // without q, because it is the live state.
                            for (int i = 0; i < graphicsStateCount - 1; i++)
                            {
                                ClearControl(nextOutput, gsList[i]);
                                PdfSyntaxWriter.WriteText(nextOutput, "q\n");
                            }

                            for (int i = 0; i < gsList.Count; i++)
                            {
                                this.graphicsState.Push(gsList[i]);
                            }

                            ClearControl(nextOutput, graphicsState);

                            // If the layer starts inside a text object, the prologue reopens one
                            // with the current font, rendering mode and text matrix. ClearControl
                            // closes its own BT, so this BT stays open until the layer's EMC.
                            if (valuesList)
                            {
                                PdfSyntaxWriter.WriteText(nextOutput, "BT\n");

                                if (!string.IsNullOrEmpty(graphicsState.FontDictionaryID))
                                {
                                    PdfSyntaxWriter.WriteText(nextOutput, graphicsState.FontDictionaryID + " ");
                                    PdfSyntaxWriter.WriteReals(nextOutput, graphicsState.FontSize);
                                    PdfSyntaxWriter.WriteText(nextOutput, "Tf\n");
                                }

                                PdfSyntaxWriter.WriteIntegers(nextOutput, (int)graphicsState.TextRenderingMode);
                                PdfSyntaxWriter.WriteText(nextOutput, "Tr\n");
                                PdfSyntaxWriter.WriteReals(nextOutput, graphicsState.Tm.M11, graphicsState.Tm.M12, graphicsState.Tm.M21, graphicsState.Tm.M22, graphicsState.Tm.TX, graphicsState.Tm.TY);
                                PdfSyntaxWriter.WriteText(nextOutput, "Tm\n");
                            }
                        }
                    }
                }

                if (writeBlockID)
                {
                    childTimer++;
                }

                // The properties dictionary is kept for every BDC written out, so the copied BDC
                // operands resolve.
                if (childTimer > 0 && table != null)
                {
                    dataCount[propsName] = table;
                }
            }
            else if (op == PdfContentStreamOperatorType.BeginMarkedContent)
            {
                if (childTimer > 0)
                {
                    childTimer++;
                }
            }
            else if (op == PdfContentStreamOperatorType.EndMarkedContent)
            {
                // Depth 1 marks the EMC that closes the layer. A pending text object is closed,
                // and one Q is written for each q opened by the prologue. This assumes the stack
                // depth is the same as it was when the layer began.
                if (childTimer == 1)
                {
                    if (valuesList)
                    {
                        PdfSyntaxWriter.WriteText(nextOutput, "ET\n");
                    }

                    PdfSyntaxWriter.WriteText(nextOutput, "\nEMC\n");

                    // The count is one less than the stack size, matching the graphicsStateCount -
                    // 1 q operators written when the layer began.
                    for (int i = 0; i < this.graphicsState.Count - 1; i++)
                    {
                        PdfSyntaxWriter.WriteText(nextOutput, "Q\n");
                    }
                }

                if (childTimer > 0)
                {
                    childTimer--;
                }
            }

            // Every other operator inside the layer is written back out. doubleOperands[0] holds
            // the number of numeric operands, and those operands follow from index 1.
            if (childTimer > 0 && op != PdfContentStreamOperatorType.BeginImage)
            {
                // For SCN and scn the colour components come before the pattern name. For other
                // operators the name operands come first, as in "/F1 12 Tf".
                if (op == PdfContentStreamOperatorType.SetStrokeColorN || op == PdfContentStreamOperatorType.SetFillColorN)
                {
                    if (doubleOperands[0] > 0)
                    {
                        PdfSyntaxWriter.WriteReals(nextOutput, doubleOperands, 1, (int)doubleOperands[0]);
                    }

                    for (int i = 0; i < objectOperands.Count; i++)
                    {
                        objectOperands[i].Save(valuesPosition, 0);
                        nextOutput.WriteByte((byte)' ');
                    }
                }
                else
                {
                    for (int i = 0; i < objectOperands.Count; i++)
                    {
                        objectOperands[i].Save(valuesPosition, 0);
                        nextOutput.WriteByte((byte)' ');
                    }

                    if (doubleOperands[0] > 0)
                    {
                        PdfSyntaxWriter.WriteReals(nextOutput, doubleOperands, 1, (int)doubleOperands[0]);
                    }
                }

                string operatorString = PdfContentStreamOperator.OpCodeOf(op);
                PdfSyntaxWriter.WriteText(nextOutput, operatorString + "\n");
            }
        }

        /// <summary>
        /// Writes one graphics state as operators: CTM, line settings, dash, both colour spaces
        /// with their colours (including the pattern name when the space is a pattern), and a BT/ET
        /// pair that sets font, rendering mode and text matrix. Because the text state persists
        /// after ET, a later BT can use it.
        /// </summary>
        private void ClearControl(System.IO.Stream logID, PdfGraphicsState childWindow)
        {
            ContentStreamBuilder.ConcatenateMatrix(logID, childWindow.CTM.M11, childWindow.CTM.M12, childWindow.CTM.M21, childWindow.CTM.M22, childWindow.CTM.TX, childWindow.CTM.TY);
            ContentStreamBuilder.SetLineCap(logID, (int)childWindow.LineCap);
            ContentStreamBuilder.SetLineJoin(logID, (int)childWindow.LineJoin);
            ContentStreamBuilder.SetLineWidth(logID, childWindow.LineWidth);
            ContentStreamBuilder.SetMiterLimit(logID, childWindow.MiterLimit);

            //StrokeColorSpace
            ContentStreamBuilder.SetStrokeColorSpace(logID, childWindow.StrokeColorSpaceID);

            // A pattern space is detected either by its name or by a resolved colour space object,
            // since a named resource may itself be a pattern space.
            if (childWindow.StrokeColorSpaceID == "/Pattern" || (childWindow.StrokeColorSpace != null && childWindow.StrokeColorSpace.Type == PdfColorSpaceType.Pattern))
            {
                ContentStreamBuilder.SetStrokeColorN(logID, childWindow.StrokeColorSpace, childWindow.StrokePatternColorID, childWindow.StrokeColor, 0, childWindow.StrokeColor.Length);
            }
            else
            {
                ContentStreamBuilder.SetStrokeColor(logID, childWindow.StrokeColorSpace, childWindow.StrokeColor, 0, childWindow.StrokeColor.Length);
            }

            //FillColorSpace
            ContentStreamBuilder.SetFillColorSpace(logID, childWindow.FillColorSpaceID);

            if (childWindow.FillColorSpaceID == "/Pattern" || (childWindow.FillColorSpace != null && childWindow.FillColorSpace.Type == PdfColorSpaceType.Pattern))
            {
                ContentStreamBuilder.SetFillColorN(logID, childWindow.FillColorSpace, childWindow.FillPatternColorID, childWindow.FillColor, 0, childWindow.FillColor.Length);
            }
            else
            {
                ContentStreamBuilder.SetFillColor(logID, childWindow.FillColorSpace, childWindow.FillColor, 0, childWindow.FillColor.Length);
            }

            ContentStreamBuilder.SetLineDashPattern(logID, childWindow.DashPattern, childWindow.DashPhase);
            PdfSyntaxWriter.WriteText(logID, "BT\n");

            if (!string.IsNullOrEmpty(childWindow.FontDictionaryID))
            {
                PdfSyntaxWriter.WriteText(logID, childWindow.FontDictionaryID + " ");
                PdfSyntaxWriter.WriteReals(logID, childWindow.FontSize);
                PdfSyntaxWriter.WriteText(logID, "Tf\n");
            }

            PdfSyntaxWriter.WriteIntegers(logID, (int)childWindow.TextRenderingMode);
            PdfSyntaxWriter.WriteText(logID, "Tr\n");
            PdfSyntaxWriter.WriteReals(logID, childWindow.Tm.M11, childWindow.Tm.M12, childWindow.Tm.M21, childWindow.Tm.M22, childWindow.Tm.TX, childWindow.Tm.TY);
            PdfSyntaxWriter.WriteText(logID, "Tm\n");
            PdfSyntaxWriter.WriteText(logID, "ET\n");
        }
    }
}
