/*
 * Parses a PDF content stream token by token and hands each operator, with the operands gathered
 * before it, to overridable hooks in subclasses. ParseContent drives the loop: array, dictionary,
 * name and string tokens are built into COS objects and collected in one list, while numeric
 * tokens go into a counted double array. When an operator token arrives, both buffers go to
 * HandleOperator and are then emptied. The protected helpers check operand shapes, look up
 * resources through a chain of Parent links, and update a PdfGraphicsState for the common graphics
 * and text operators. HandleInlineImage reads an inline image through the parser that ParseContent
 * holds, so it can only be used while a parse is running.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Content
{
    /// <summary>
    /// Base class for content stream consumers; subclasses override HandleOperator and
    /// HandleEndParsing and call the protected helpers to keep the graphics state in step with the
    /// stream.
    /// </summary>
    public class PdfContentParser
    {
        /// <summary>
        /// Stack of graphics states; both constructors push one state, so the stack starts with
        /// exactly one entry.
        /// </summary>
        protected Stack<PdfGraphicsState> graphicsState;
        /// <summary>
        /// Created fresh by each ParseContent call and set back to null when the loop ends
        /// normally; HandleInlineImage reads from it, so it is only usable while ParseContent is
        /// running.
        /// </summary>
        internal CosObjectParser logID;
        /// <summary>
        /// Volatile so Stop can be called from another thread and still be seen by the parse loop,
        /// which checks it before reading each token.
        /// </summary>
        private volatile bool stopRequested = false;
        /// <summary>
        /// Opaque value stored and returned through Context; nothing shown here reads it.
        /// </summary>
        protected object context = null;
        /// <summary>
        /// With operatorEndIndex, marks the stream span of the operator just seen: start is the
        /// previous operator's end position and end is the stream position after the current
        /// operator, so the span covers that operator and its operands.
        /// </summary>
        protected long operatorStartIndex = 0;
        protected long operatorEndIndex = 0;
        /// <summary>
        /// Non-numeric operands (arrays, dictionaries, names, strings) gathered since the last
        /// operator, in stream order; they are kept apart from the numbers, so the order between
        /// the two kinds is lost.
        /// </summary>
        private List<PdfCosObject> objectOperandList;
        /// <summary>
        /// Counted array: element 0 holds the number of numeric operands and elements 1 to that
        /// count hold the values. With 65 slots at most 64 numbers fit; for example "1 0 0 1 50 50
        /// cm" leaves 6 in element 0 and the six values in elements 1 to 6.
        /// </summary>
        private double[] numericOperands;
        /// <summary>
        /// Scratch buffer that the tokenizer writes each token into; it is overwritten by the next
        /// token, so any value that must be kept is copied out first.
        /// </summary>
        protected byte[] workBuffer;

        /// <summary>
        /// Starts from a new default graphics state and empty operand buffers.
        /// </summary>
        public PdfContentParser()
        {
            graphicsState = new Stack<PdfGraphicsState>();
            graphicsState.Push(new PdfGraphicsState());
            objectOperandList = new List<PdfCosObject>();
            numericOperands = new double[65];
            numericOperands[0] = 0;
            stopRequested = false;
            workBuffer = new byte[16384];
        }

        /// <summary>
        /// Starts from a copy made by PdfGraphicsState's copy constructor, so changes made during
        /// parsing are applied to that copy and not to the caller's object.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfContentParser(PdfGraphicsState initialGraphicsState)
        {
            graphicsState = new Stack<PdfGraphicsState>();
            graphicsState.Push(new PdfGraphicsState(initialGraphicsState));
            objectOperandList = new List<PdfCosObject>();
            numericOperands = new double[65];
            numericOperands[0] = 0;
            workBuffer = new byte[16384];
        }

        /// <summary>
        /// Lets a caller attach any object to the parser; the value is stored and returned
        /// unchanged.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public object Context
        {
            get
            {
                return context;
            }
            set
            {
                context = value;
            }
        }

        /// <summary>
        /// Reads tokens until the tokenizer reports an end token or Stop is called, and calls
        /// HandleOperator once per operator token. A negative token length raises
        /// PdfInvalidPageContentException, as do more than 64 numbers before a single operator.
        /// When clearOperandsList is false, operands left over from an earlier call (gathered after
        /// its last operator) are passed on to the first operator of this stream. HandleEndParsing
        /// runs only when notifyEndParsing is true and the loop was not stopped.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void ParseContent(PdfStream stream, bool clearOperandsList, bool notifyEndParsing)
        {
            PdfTokenType lineType;
            int tokenLength = 0;
            bool endParsing = false;
            // Resets the span markers so the first operator's span begins at position 0.
            operatorStartIndex = operatorEndIndex = 0;

            // Resets both buffers; setting the count in element 0 to zero is enough to empty the
            // numeric operands.
            if (clearOperandsList)
            {
                objectOperandList.Clear();
                numericOperands[0] = 0;
            }

            PdfCosObject operand = null;

            // A new parser per call binds tokenization to the given stream; HandleInlineImage
            // reuses this same instance to continue reading right after the operator.
            logID = new CosObjectParser(stream);
            while (!endParsing)
            {
                // Checked once per token, so a stop requested from inside HandleOperator takes
                // effect before the next token is read.
                if (stopRequested == true)
                {
                    break;
                }

                // The tokenizer fills workBuffer and returns the token length, and it reports the
                // token's kind through lineType, which the switch below uses to decide how the
                // token is stored.
                tokenLength = logID.Tokenizer.NextToken(workBuffer, out lineType);
                if (tokenLength < 0)
                {
                    throw new PdfInvalidPageContentException("Invalid token in page content stream.");
                }

                switch (lineType)
                {
                    // Either of these two token kinds ends the loop; any operands collected since
                    // the last operator are left in the buffers and are not passed to
                    // HandleOperator.
                    case PdfTokenType.handlerLength:
                    case PdfTokenType.valuesList:
                        endParsing = true;
                        break;
                    // The tokenizer stops at the start of the array; ParseArray then reads the
                    // rest of it from the same parser, and the result becomes one object operand.
                    case PdfTokenType.childKeywords:
                        operand = logID.ParseArray(workBuffer, 0, 0);
                        objectOperandList.Add(operand);
                        break;
                    case PdfTokenType.nextOutput:
                        operand = logID.ParseDictionary(workBuffer, 0, 0);
                        objectOperandList.Add(operand);
                        break;
                    // The token bytes are decoded with PdfDocEncoding and the "/" prefix is added
                    // before the name is matched, so the operand is a PdfCosName whose Value
                    // starts with "/".
                    case PdfTokenType.rootNames:
                        operand = PdfNames.GetMatchingName("/" + PdfDocEncoding.Instance.GetString(workBuffer, 0, tokenLength));
                        objectOperandList.Add(operand);
                        break;
                    case PdfTokenType.logID:
                    case PdfTokenType.childWindow:
                        // The guard is checked before the count is incremented: at 64 stored
                        // numbers the count equals Length - 1 and the next number throws.
                        if (numericOperands[0] >= numericOperands.Length - 1)
                        {
                            throw new PdfInvalidPageContentException("Too many operands in page content stream.");
                        }
                        // The count is incremented first and then used as the index, so the first
                        // number goes into element 1.
                        ++numericOperands[0];
                        numericOperands[(int)numericOperands[0]] = PdfStringHelper.ParseNumber(workBuffer, 0, tokenLength);
                        break;
                    // The bytes are copied out of workBuffer because the next token would
                    // overwrite them, and the copy becomes the BinaryValue of a new PdfCosString.
                    case PdfTokenType.wrapperToken:
                        byte[] binaryValue = new byte[tokenLength];
                        Array.Copy(workBuffer, binaryValue, tokenLength);
                        operand = new PdfCosString();
                        (operand as PdfCosString).BinaryValue = binaryValue;
                        objectOperandList.Add(operand);
                        break;
                    case PdfTokenType.childTimer:
                        {
                            // Moves the span forward: the previous end becomes the new start, and
                            // the current stream position becomes the new end.
                            operatorStartIndex = operatorEndIndex;
                            operatorEndIndex = stream.Position;

                            // The opcode is identified from the raw token bytes, and
                            // HandleOperator receives the shared operand buffers directly.
                            PdfContentStreamOperatorType op = PdfContentStreamOperator.TypeOfOpCode(workBuffer, tokenLength);
                            HandleOperator(op, numericOperands, objectOperandList);
                            // Both buffers are emptied right after the handler returns, so an
                            // override has to copy any operand it wants to keep past the call.
                            objectOperandList.Clear();
                            numericOperands[0] = 0;
                            break;
                        }
                    // These token kinds are read and skipped without changing the operand buffers.
                    case PdfTokenType.versionInstance:
                    case PdfTokenType.firstLine:
                    case PdfTokenType.valuesPosition:
                    case PdfTokenType.userDataEnabled:
                        break;
                }
            }

            // A stopped parse skips the end notification, so subclasses can tell a full pass apart
            // from one that was stopped.
            if (notifyEndParsing == true && stopRequested == false)
            {
                HandleEndParsing();
            }

            // Dropping the parser at the end of a normal pass means HandleInlineImage cannot be
            // called once ParseContent has returned.
            logID = null;
        }

        /// <summary>
        /// Hook called once for each operator; the default does nothing. doubleOperands uses the
        /// counted layout of numericOperands (count in element 0), and objectOperands holds the
        /// non-numeric operands in stream order.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public virtual void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
        }

        /// <summary>
        /// Hook called after a full pass when the caller asks for it; the default does nothing.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public virtual void HandleEndParsing()
        {
        }

        /// <summary>
        /// Only sets the flag; the loop ends before its next token read, and HandleEndParsing is
        /// then skipped.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void Stop()
        {
            stopRequested = true;
        }

        /// <summary>
        /// Replaces the whole graphics state stack with a single entry, the given state object
        /// itself rather than a copy.
        /// </summary>
        internal void PrintDialog(PdfGraphicsState gs)
        {
            graphicsState.Clear();
            graphicsState.Push(gs);
        }

        /// <summary>
        /// Checks the number of numeric operands (element 0) and the number and type of object
        /// operands against a fixed shape for each listed operator; any operator not listed passes.
        /// For example "100 200 m" passes as MoveTo, while "/F1 12 Tf" passes as SetTextFontAndSize
        /// only because it has one number and one name.
        /// </summary>
        protected bool IsValidOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            bool b = true;

            switch(op)
            {
                case PdfContentStreamOperatorType.CCurveTo:
                    b = (doubleOperands[0] == 6 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.ConcatenateMatrix:
                    b = (doubleOperands[0] == 6 && objectOperands.Count == 0);
                    break;

                // Operators that take only a resource name must have no numbers and exactly one
                // PdfCosName.
                case PdfContentStreamOperatorType.DisplayXObject:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosName);
                    break;

                case PdfContentStreamOperatorType.LineTo:
                    b = (doubleOperands[0] == 2 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.MoveTextPosition:
                    b = (doubleOperands[0] == 2 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.MoveTextPositionSetLeading:
                    b = (doubleOperands[0] == 2 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.MoveTo:
                    b = (doubleOperands[0] == 2 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetCharacterSpacing:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetCmykFill:
                    b = (doubleOperands[0] == 4 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetCmykStroke:
                    b = (doubleOperands[0] == 4 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetFillColorSpace:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosName);
                    break;

                case PdfContentStreamOperatorType.SetFlatnessTolerance:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetGrayFill:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetGrayStroke:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetLineCap:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetLineJoin:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetLineWidth:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetMiterLimit:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetRgbStroke:
                    b = (doubleOperands[0] == 3 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetStrokeColorSpace:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosName);
                    break;

                // Requires one number and one name; because numbers and objects are stored apart,
                // operand order is not checked.
                case PdfContentStreamOperatorType.SetTextFontAndSize:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 1 && objectOperands[0] is PdfCosName);
                    break;

                case PdfContentStreamOperatorType.SetTextHorizontalScaling:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetTextLeading:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetTextMatrix:
                    b = (doubleOperands[0] == 6 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetTextRendering:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetTextRise:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetWordSpacing:
                    b = (doubleOperands[0] == 1 && objectOperands.Count == 0);
                    break;

                // ShowText and ShowText3 need a single string, ShowText2 needs a single array, and
                // ShowText4 needs two numbers plus a string.
                case PdfContentStreamOperatorType.ShowText:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosString);
                    break;

                case PdfContentStreamOperatorType.ShowText2:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosArray);
                    break;

                case PdfContentStreamOperatorType.ShowText3:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosString);
                    break;

                case PdfContentStreamOperatorType.ShowText4:
                    b = (doubleOperands[0] == 2 && objectOperands.Count == 1 && objectOperands[0] is PdfCosString);
                    break;

                case PdfContentStreamOperatorType.VCurveTo:
                    b = (doubleOperands[0] == 4 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.YCurveTo:
                    b = (doubleOperands[0] == 4 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.Rectangle:
                    b = (doubleOperands[0] == 4 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetRgbFill:
                    b = (doubleOperands[0] == 3 && objectOperands.Count == 0);
                    break;

                case PdfContentStreamOperatorType.SetGraphicsState:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosName);
                    break;

                case PdfContentStreamOperatorType.SetShading:
                    b = (doubleOperands[0] == 0 && objectOperands.Count == 1 && objectOperands[0] is PdfCosName);
                    break;
            }

            // True for every operator not matched above, so callers must not read a false result
            // as "unknown operator".
            return b;
        }

        /// <summary>
        /// Looks up fontID in the Font subdictionary of Resources, starting at containerDictionary
        /// and following Parent links until a match is found. The first level that has a dictionary
        /// under that name wins; null is returned when the chain ends without a match. A
        /// non-dictionary entry counts as missing, so the search carries on upward.
        /// </summary>
        protected PdfCosDictionary FindFontInResources(PdfCosDictionary containerDictionary, PdfCosName fontID)
        {
            PdfCosDictionary fontDictionary = null;

            while (containerDictionary != null)
            {

                // A level with no Resources or no Font subdictionary is passed over rather than
                // ending the search.
                PdfCosDictionary resourceDictionary = containerDictionary[PdfNames.Resources] as PdfCosDictionary;
                if (resourceDictionary != null)
                {
                    PdfCosDictionary fontResourcesDictionary = resourceDictionary[PdfNames.Font] as PdfCosDictionary;
                    if (fontResourcesDictionary != null)
                    {
                        fontDictionary = fontResourcesDictionary[fontID] as PdfCosDictionary;
                    }
                }

                if (fontDictionary != null)
                {
                    break;
                }

                // Moves up one level; the loop ends when Parent is absent or is not a dictionary.
                containerDictionary = containerDictionary[PdfNames.Parent] as PdfCosDictionary;
            }

            return fontDictionary;
        }

        /// <summary>
        /// Same Parent-chain search as FindFontInResources, but in the ColorSpace subdictionary and
        /// without a type filter, so the result may be a name, an array or any other COS object.
        /// </summary>
        protected PdfCosObject FindColorSpaceInResources(PdfCosDictionary containerDictionary, PdfCosName colorSpaceID)
        {
            PdfCosObject colorSpace = null;

            // The three device color space names are returned as they are, without a resource
            // lookup, so a resource entry with one of those names is never consulted.
            if ((colorSpaceID.Value == "/DeviceRGB" || colorSpaceID.Value == "/DeviceCMYK" || colorSpaceID.Value == "/DeviceGray"))
            {
                return colorSpaceID;
            }

            while (containerDictionary != null)
            {
                PdfCosDictionary resourceDictionary = containerDictionary[PdfNames.Resources] as PdfCosDictionary;
                if (resourceDictionary != null)
                {
                    PdfCosDictionary colorSpaceResourcesDictionary = resourceDictionary[PdfNames.ColorSpace] as PdfCosDictionary;
                    if (colorSpaceResourcesDictionary != null)
                    {
                        // Any non-null entry stops the search, whatever its COS type.
                        colorSpace = colorSpaceResourcesDictionary[colorSpaceID];
                    }
                }

                if (colorSpace != null)
                {
                    break;
                }

                containerDictionary = containerDictionary[PdfNames.Parent] as PdfCosDictionary;
            }

            return colorSpace;

        }

        /// <summary>
        /// Parent-chain search in the XObject subdictionary; only an entry that is a PdfCosStream
        /// counts as a match.
        /// </summary>
        protected PdfCosStream FindXObjectInResources(PdfCosDictionary containerDictionary, PdfCosName xObjectID)
        {
            PdfCosStream xObject = null;

            while (containerDictionary != null)
            {
                PdfCosDictionary resourceDictionary = containerDictionary[PdfNames.Resources] as PdfCosDictionary;
                if (resourceDictionary != null)
                {
                    PdfCosDictionary xObjectResourcesDictionary = resourceDictionary[PdfNames.XObject] as PdfCosDictionary;
                    if (xObjectResourcesDictionary != null)
                    {
                        xObject = xObjectResourcesDictionary[xObjectID] as PdfCosStream;
                    }
                }

                if (xObject != null)
                {
                    break;
                }

                containerDictionary = containerDictionary[PdfNames.Parent] as PdfCosDictionary;
            }

            return xObject;
        }

        /// <summary>
        /// Parent-chain search in the Shading subdictionary; only dictionary entries count, so a
        /// shading stored as a stream is not returned unless PdfCosStream derives from
        /// PdfCosDictionary.
        /// </summary>
        protected PdfCosDictionary FindShadingInResources(PdfCosDictionary containerDictionary, PdfCosName shadingID)
        {
            PdfCosDictionary shading = null;

            while (containerDictionary != null)
            {
                PdfCosDictionary resourceDictionary = containerDictionary[PdfNames.Resources] as PdfCosDictionary;
                if (resourceDictionary != null)
                {
                    PdfCosDictionary shadingResourcesDictionary = resourceDictionary[PdfNames.Shading] as PdfCosDictionary;
                    if (shadingResourcesDictionary != null)
                    {
                        shading = shadingResourcesDictionary[shadingID] as PdfCosDictionary;
                    }
                }

                if (shading != null)
                {
                    break;
                }

                containerDictionary = containerDictionary[PdfNames.Parent] as PdfCosDictionary;
            }

            return shading;
        }

        /// <summary>
        /// Parent-chain search in the Pattern subdictionary, accepting dictionary entries only.
        /// </summary>
        protected PdfCosDictionary FindPatternInResources(PdfCosDictionary containerDictionary, PdfCosName patternID)
        {
            PdfCosDictionary pattern = null;

            while (containerDictionary != null)
            {
                PdfCosDictionary resourceDictionary = containerDictionary[PdfNames.Resources] as PdfCosDictionary;
                if (resourceDictionary != null)
                {
                    PdfCosDictionary patternResourcesDictionary = resourceDictionary[PdfNames.Pattern] as PdfCosDictionary;
                    if (patternResourcesDictionary != null)
                    {
                        pattern = patternResourcesDictionary[patternID] as PdfCosDictionary;
                    }
                }

                if (pattern != null)
                {
                    break;
                }

                containerDictionary = containerDictionary[PdfNames.Parent] as PdfCosDictionary;
            }

            return pattern;
        }

        /// <summary>
        /// Parent-chain search in the ExtGState subdictionary, accepting dictionary entries only.
        /// </summary>
        protected PdfCosDictionary FindExtGStateInResources(PdfCosDictionary containerDictionary, PdfCosName gsID)
        {
            PdfCosDictionary gs = null;

            while (containerDictionary != null)
            {
                PdfCosDictionary resourceDictionary = containerDictionary[PdfNames.Resources] as PdfCosDictionary;
                if (resourceDictionary != null)
                {
                    PdfCosDictionary gsResourcesDictionary = resourceDictionary[PdfNames.ExtGState] as PdfCosDictionary;
                    if (gsResourcesDictionary != null)
                    {
                        gs = gsResourcesDictionary[gsID] as PdfCosDictionary;
                    }
                }

                if (gs != null)
                {
                    break;
                }

                containerDictionary = containerDictionary[PdfNames.Parent] as PdfCosDictionary;
            }

            return gs;
        }

        /// <summary>
        /// Parent-chain search in the Properties subdictionary, accepting dictionary entries only.
        /// </summary>
        protected PdfCosDictionary FindPropertyInResources(PdfCosDictionary containerDictionary, PdfCosName propertyID)
        {
            PdfCosDictionary property = null;

            while (containerDictionary != null)
            {
                PdfCosDictionary resourceDictionary = containerDictionary[PdfNames.Resources] as PdfCosDictionary;
                if (resourceDictionary != null)
                {
                    PdfCosDictionary propertiesResourcesDictionary = resourceDictionary[PdfNames.Properties] as PdfCosDictionary;
                    if (propertiesResourcesDictionary != null)
                    {
                        property = propertiesResourcesDictionary[propertyID] as PdfCosDictionary;
                    }
                }

                if (property != null)
                {
                    break;
                }

                containerDictionary = containerDictionary[PdfNames.Parent] as PdfCosDictionary;
            }

            return property;
        }

        /// <summary>
        /// Builds a matrix from operands 1 to 6 and folds it into the CTM in place, so the change
        /// lasts until the state is replaced. IsValidOperator's check that exactly six numbers are
        /// present is what keeps these reads meaningful.
        /// </summary>
        protected void HandleConcatenateMatrix(PdfGraphicsState gs, double[] doubleOperands)
        {
            PdfMatrix matrix = new PdfMatrix(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4], doubleOperands[5], doubleOperands[6]);
            gs.CTM.Multiply(matrix);
        }

        /// <summary>
        /// The ID is always recorded first, even when no color space object can be built for it.
        /// </summary>
        protected void HandleSetStrokeColorSpace(PdfGraphicsState gs, PdfCosDictionary container, PdfCosName colorSpaceID)
        {
            gs.StrokeColorSpaceID = colorSpaceID.Value;

            // Resolution has three outcomes: a found resource (or a device name) is turned into a
            // color space named after the ID; an unresolved "/Pattern" becomes a pattern color
            // space with no base; any other unresolved name leaves the previous StrokeColorSpace
            // in place.
            PdfCosObject colorSpaceObject = FindColorSpaceInResources(container, colorSpaceID);
            if (colorSpaceObject != null)
            {
                gs.StrokeColorSpace = PdfColorSpace.CreateFromCosColorSpace(colorSpaceObject);
                // CreateFromCosColorSpace may return null, and the name is only set on a color
                // space that was actually created.
                if (gs.StrokeColorSpace != null)
                {
                    gs.StrokeColorSpace.Name = colorSpaceID.Value;
                }
            }
            else if (colorSpaceID.Value == "/Pattern")
            {
                gs.StrokePatternColorID = "/Pattern";
                gs.StrokeColorSpace = new PdfPatternColorSpace(null);
                gs.StrokeColorSpace.Name = colorSpaceID.Value;
            }
        }

        /// <summary>
        /// Fill counterpart of HandleSetStrokeColorSpace, with the same three outcomes applied to
        /// the fill fields.
        /// </summary>
        protected void HandleSetFillColorSpace(PdfGraphicsState gs, PdfCosDictionary container, PdfCosName colorSpaceID)
        {
            gs.FillColorSpaceID = colorSpaceID.Value;

            PdfCosObject colorSpaceObject = FindColorSpaceInResources(container, colorSpaceID);
            if (colorSpaceObject != null)
            {
                gs.FillColorSpace = PdfColorSpace.CreateFromCosColorSpace(colorSpaceObject);
                if (gs.FillColorSpace != null)
                {
                    gs.FillColorSpace.Name = colorSpaceID.Value;
                }
            }
            else if (colorSpaceID.Value == "/Pattern")
            {
                gs.FillPatternColorID = "/Pattern";
                gs.FillColorSpace = new PdfPatternColorSpace(null);
                gs.FillColorSpace.Name = colorSpaceID.Value;
            }
        }

        /// <summary>
        /// Copies the counted numeric operands into a new color array. For example "0.2 0.4 0.6 SC"
        /// gives StrokeColor {0.2, 0.4, 0.6}; the color space is left unchanged.
        /// </summary>
        protected void HandleSetStrokeColor(PdfGraphicsState gs, double[] operands)
        {
            // An empty pattern ID records that the current stroke color is numeric rather than a
            // pattern.
            gs.StrokePatternColorID = "";
            gs.StrokeColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.StrokeColor, 0, gs.StrokeColor.Length);
        }

        /// <summary>
        /// Fill counterpart of HandleSetStrokeColor; it also clears the fill pattern ID and copies
        /// as many components as element 0 counts.
        /// </summary>
        protected void HandleSetFillColor(PdfGraphicsState gs, double[] operands)
        {
            gs.FillPatternColorID = "";
            gs.FillColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.FillColor, 0, gs.FillColor.Length);
        }

        /// <summary>
        /// Switches the stroke color space to a new RGB space and copies the operand count given in
        /// element 0; the count is not forced to three here, which is what IsValidOperator checks.
        /// </summary>
        protected void HandleSetRgbStroke(PdfGraphicsState gs, double[] operands)
        {
            gs.StrokeColorSpaceID = "/DeviceRGB";
            gs.StrokeColorSpace = new PdfRgbColorSpace();
            gs.StrokeColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.StrokeColor, 0, gs.StrokeColor.Length);
        }

        /// <summary>
        /// Fill counterpart: switches to RGB and copies the counted operands.
        /// </summary>
        protected void HandleSetRgbFill(PdfGraphicsState gs, double[] operands)
        {
            gs.FillColorSpaceID = "/DeviceRGB";
            gs.FillColorSpace = new PdfRgbColorSpace();
            gs.FillColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.FillColor, 0, gs.FillColor.Length);
        }

        /// <summary>
        /// Switches the stroke color space to CMYK and copies the counted operands (four when
        /// IsValidOperator passed).
        /// </summary>
        protected void HandleSetCmykStroke(PdfGraphicsState gs, double[] operands)
        {
            gs.StrokeColorSpaceID = "/DeviceCMYK";
            gs.StrokeColorSpace = new PdfCmykColorSpace();
            gs.StrokeColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.StrokeColor, 0, gs.StrokeColor.Length);
        }

        /// <summary>
        /// Fill counterpart for CMYK.
        /// </summary>
        protected void HandleSetCmykFill(PdfGraphicsState gs, double[] operands)
        {
            gs.FillColorSpaceID = "/DeviceCMYK";
            gs.FillColorSpace = new PdfCmykColorSpace();
            gs.FillColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.FillColor, 0, gs.FillColor.Length);
        }

        /// <summary>
        /// Switches the stroke color space to gray and copies the counted operands (one when
        /// IsValidOperator passed).
        /// </summary>
        protected void HandleSetGrayStroke(PdfGraphicsState gs, double[] operands)
        {
            gs.StrokeColorSpaceID = "/DeviceGray";
            gs.StrokeColorSpace = new PdfGrayColorSpace();
            gs.StrokeColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.StrokeColor, 0, gs.StrokeColor.Length);
        }

        /// <summary>
        /// Fill counterpart for gray.
        /// </summary>
        protected void HandleSetGrayFill(PdfGraphicsState gs, double[] operands)
        {
            gs.FillColorSpaceID = "/DeviceGray";
            gs.FillColorSpace = new PdfGrayColorSpace();
            gs.FillColor = new double[(int)operands[0]];
            Array.Copy(operands, 1, gs.FillColor, 0, gs.FillColor.Length);
        }

        /// <summary>
        /// Reads element 1 without checking the count; with no operands it would read whatever is
        /// left there from an earlier operator.
        /// </summary>
        protected void HandleSetLineWidth(PdfGraphicsState gs, double[] operands)
        {
            gs.LineWidth = operands[1];
        }

        /// <summary>
        /// The operand is truncated to an int before the enum cast, so 1.7 becomes 1; values
        /// outside the enum's defined members are stored as they are.
        /// </summary>
        protected void HandleSetLineCap(PdfGraphicsState gs, double[] operands)
        {
            gs.LineCap = (PdfLineCap)(int)operands[1];
        }

        /// <summary>
        /// Same truncation and cast as HandleSetLineCap, applied to the line join.
        /// </summary>
        protected void HandleSetLineJoin(PdfGraphicsState gs, double[] operands)
        {
            gs.LineJoin = (PdfLineJoin)(int)operands[1];
        }

        /// <summary>
        /// Takes the phase from the first number and the pattern from the first object operand. For
        /// example "[3 2] 0 d" gives DashPattern {3, 2} and DashPhase 0. Missing parts leave the
        /// current values unchanged.
        /// </summary>
        protected void HandleSetLineDashPattern(PdfGraphicsState gs, double[] operands, List<PdfCosObject> objectOperands)
        {
            // With no numeric operand the existing phase is kept.
            if (operands[0] > 0)
            {
                gs.DashPhase = operands[1];
            }

            // Each array element is read as a number through GetElementAsNumber, in order.
            if (objectOperands.Count > 0)
            {
                PdfCosArray patternArray = objectOperands[0] as PdfCosArray;
                double[] pattern = new double[patternArray.Length];
                for (int i = 0; i < pattern.Length; ++i)
                {
                    pattern[i] = patternArray.GetElementAsNumber(i);
                }
                gs.DashPattern = pattern;
            }
        }

        /// <summary>
        /// Resets both text matrices to new default matrices at the start of each text object.
        /// </summary>
        protected void HandleBeginText(PdfGraphicsState gs)
        {
            gs.Tm = new PdfMatrix();
            gs.Tlm = new PdfMatrix();
        }

        /// <summary>
        /// Tm is built from the six operands, and Tlm gets a separate copy so later changes to Tm
        /// do not alter the line matrix.
        /// </summary>
        protected void HandleSetTextMatrix(PdfGraphicsState gs, double[] operands)
        {
            gs.Tm = new PdfMatrix(operands[1], operands[2], operands[3], operands[4], operands[5], operands[6]);
            gs.Tlm = new PdfMatrix(gs.Tm);
        }

        /// <summary>
        /// Translates Tm by (tx, ty) in place and then copies the result into Tlm, so the two match
        /// after each line move.
        /// </summary>
        protected void HandleMoveTextPosition(PdfGraphicsState gs, double[] operands)
        {
            gs.Tm.Translate(operands[1], operands[2]);
            gs.Tlm = new PdfMatrix(gs.Tm);
        }

        /// <summary>
        /// Moves like HandleMoveTextPosition and also sets leading to the negated ty: "0 -14 TD"
        /// moves down 14 and sets TextLeading to 14.
        /// </summary>
        protected void HandleMoveTextPositionSetLeading(PdfGraphicsState gs, double[] operands)
        {
            HandleMoveTextPosition(gs, operands);
            gs.TextLeading = -operands[2];
        }

        /// <summary>
        /// Moves to the next line by translating Tm down by the current leading; with TextLeading
        /// 14 this is a translation of (0, -14).
        /// </summary>
        protected void HandleMoveStartNextTextLine(PdfGraphicsState gs)
        {
            gs.Tm.Translate(0, -gs.TextLeading);
            gs.Tlm = new PdfMatrix(gs.Tm);
        }

        protected void HandleSetCharacterSpacing(PdfGraphicsState gs, double[] operands)
        {
            gs.CharacterSpacing = operands[1];
        }

        protected void HandleSetWordSpacing(PdfGraphicsState gs, double[] operands)
        {
            gs.WordSpacing = operands[1];
        }

        /// <summary>
        /// The operand is a percentage and is stored as a fraction: "90 Tz" gives HorizontalScaling
        /// 0.9.
        /// </summary>
        protected void HandleSetTextHorizontalScaling(PdfGraphicsState gs, double[] operands)
        {
            gs.HorizontalScaling = operands[1] / 100.0;
        }

        protected void HandleSetTextLeading(PdfGraphicsState gs, double[] operands)
        {
            gs.TextLeading = operands[1];
        }

        /// <summary>
        /// Truncates the operand to int before the enum cast, as the line cap and join handlers do.
        /// </summary>
        protected void HandleSetTextRendering(PdfGraphicsState gs, double[] operands)
        {
            gs.TextRenderingMode = (PdfTextRenderingMode)(int)operands[1];
        }

        protected void HandleSetTextRise(PdfGraphicsState gs, double[] operands)
        {
            gs.TextRise = operands[1];
        }

        /// <summary>
        /// Reads an inline image from the current position of the stream being parsed: it expands
        /// abbreviated dictionary keys, resolves a named color space through container, then either
        /// decodes the data or skips over it. In every case it scans forward past the closing EI.
        /// It returns the decoded image, or null when decodeImageData is false.
        /// </summary>
        protected PdfVisualImage HandleInlineImage(PdfContentStreamContainer container, PdfCosDictionary imageDictionary, bool decodeImageData)
        {
            // Without a given dictionary, the image dictionary is parsed from the stream, which
            // must be positioned right after BI.
            if (imageDictionary == null)
            {
                imageDictionary = logID.ParseDictionary(workBuffer, 0, 0);
            }

            // Consumes one whitespace byte after the data start; CR followed by LF is taken as a
            // single separator. Afterwards b holds the peeked byte or the LF that was read, and
            // the EI scan below starts from that value when the data is neither decoded nor
            // skipped.
            int b = logID.Stream.Peek();
            if (b == '\r' || b == '\n' || b == ' ')
            {
                logID.Stream.ReadByte();
                if (b == '\r' && logID.Stream.Peek() == '\n')
                {
                    b = logID.Stream.ReadByte();
                }
            }

            // The parsed dictionary is used as a stream object so the image decoder can read it
            // like an image XObject.
            PdfCosStream imageStream = imageDictionary.AsStream();

            // Handle names
            if (imageStream[PdfNames.ColorSpace] == null)
            {
                imageStream[PdfNames.ColorSpace] = imageStream[PdfNames.CS];
                imageStream[PdfNames.CS] = null;
            }

            // Only a color space given as a name is looked up in container's resources; an array
            // or other form is left as written.
            PdfCosName colorSpaceName = imageStream[PdfNames.ColorSpace] as PdfCosName;
            if (colorSpaceName != null)
            {
                PdfCosObject colorSpace = container.GetColorSpaceResource(colorSpaceName);
                if (colorSpace != null)
                {
                    imageStream[PdfNames.ColorSpace] = colorSpace;
                }
            }

            // Each block below copies the abbreviated key's value into the full key only when the
            // full key is absent, then clears the abbreviation, so a full key written in the
            // stream always takes precedence.
            if (imageStream[PdfNames.Width] == null)
            {
                imageStream[PdfNames.Width] = imageStream[PdfNames.W];
                imageStream[PdfNames.W] = null;
            }

            if (imageStream[PdfNames.Height] == null)
            {
                imageStream[PdfNames.Height] = imageStream[PdfNames.H];
                imageStream[PdfNames.H] = null;
            }

            if (imageStream[PdfNames.BitsPerComponent] == null)
            {
                imageStream[PdfNames.BitsPerComponent] = imageStream["/BPC"];
                imageStream["/BPC"] = null;
            }

            if (imageStream[PdfNames.Decode] == null)
            {
                imageStream[PdfNames.Decode] = imageStream[PdfNames.D];
                imageStream[PdfNames.D] = null;
            }

            if (imageStream[PdfNames.ImageMask] == null)
            {
                imageStream[PdfNames.ImageMask] = imageStream["/IM"];
                imageStream["/IM"] = null;
            }

            if (imageStream[PdfNames.DecodeParms] == null)
            {
                imageStream[PdfNames.DecodeParms] = imageStream[PdfNames.DP];
                imageStream[PdfNames.DP] = null;
            }

            if (imageStream[PdfNames.Filter] == null)
            {
                imageStream[PdfNames.Filter] = imageStream[PdfNames.F];
                imageStream[PdfNames.F] = null;
            }

            int prevByte = 0;
            PdfVisualImage visualImage = null;

            // The decoder reads straight from the parser's stream; KeepsPosition is set so the
            // decoder continues from the current position.
            if (decodeImageData == true)
            {
                imageStream.InternalStream = logID.Stream;
                imageStream.KeepsPosition = true;
                long imageDataStartPosition = logID.Stream.Position;
                visualImage = PdfImageDecoder.Decode(imageStream, true, true, null);
                long imageDataEndPosition = logID.Stream.Position;
                // When decoding left the position unchanged, the parser skips forward by the
                // decoded ImageStream's length to get past the raw data.
                if (imageDataStartPosition == imageDataEndPosition)
                {
                    logID.Stream.Position = logID.Stream.Position + visualImage.ImageStream.Length;
                }

                b = logID.Stream.Peek();
                // If the next byte is 'I', setting b to 'E' and prevByte to a space makes the scan
                // below act as if a whitespace and 'E' were just read, so it can accept this 'I'
                // at once as the end of EI.
                if (b == 'I')
                {
                    b = 'E';
                    prevByte = ' ';
                }
                else if (b == 'E')
                {
                    // Here the 'E' is consumed and b stays 'E', so the scan's next read checks for
                    // the 'I'.
                    prevByte = ' ';
                    logID.Stream.ReadByte();
                }
            }
            else if (imageStream[PdfNames.Filter] == null)
            {
                // Without decoding and without a filter, the raw data size is worked out from the
                // dictionary so the scan does not stop at an "EI" inside the pixel data; missing
                // keys give 0.
                int widthSize = imageStream.GetKeyValueAsInteger(PdfNames.Width, 0);
                int heightSize = imageStream.GetKeyValueAsInteger(PdfNames.Height, 0);
                int bitsPerComponent = imageStream.GetKeyValueAsInteger(PdfNames.BitsPerComponent, 0);

                // Get number of color components per pixel
                int colorComponents = 1;
                if (imageStream[PdfNames.ColorSpace] != null)
                {
                    PdfColorSpace cs = PdfColorSpace.CreateFromCosColorSpace(imageStream[PdfNames.ColorSpace]);
                    colorComponents = cs.ColorComponentCount;
                }

                int imageSizeInBytes = 0;
                // Only 1 and 8 bits per component are sized; other depths give 0, and the scan
                // below then has to find EI on its own.
                switch (bitsPerComponent)
                {
                    case 1:
                        // One bit per pixel, with rows rounded up to whole bytes and no color
                        // component factor: width 10 gives 2 bytes per row, so height 5 gives 10
                        // bytes in all.
                        imageSizeInBytes = (widthSize + 7) / 8;
                        break;

                    case 8:
                        // One byte per component: width 10 with a three-component color space
                        // gives 30 bytes per row.
                        imageSizeInBytes = widthSize * colorComponents;
                        break;

                    default:
                        break;
                }

                logID.Stream.Position += (imageSizeInBytes * heightSize);
                // Setting b to a space makes the scan below record a whitespace as the previous
                // byte before it reads on.
                b = ' ';
            }

            // Image data may contain the bytes 'E' and 'I'; continue until the EI operator is delimited properly.
            while (b != -1)
            {
                // An 'E' ends the image only when the byte read after it is 'I', the byte after
                // that is whitespace, and the byte before 'E' is whitespace, '>' or '~'. Otherwise
                // scanning carries on, with the byte just read treated as the next candidate.
                if (b == 'E')
                {
                    b = logID.Stream.ReadByte();
                    if (b == 'I' && PdfSyntax.IsWhiteSpace(logID.Stream.Peek()) &&
                        (PdfSyntax.IsWhiteSpace(prevByte) || prevByte == '>' || prevByte == '~'))
                    {
                        break;
                    }
                }

                prevByte = b;
                b = logID.Stream.ReadByte();
            }

            // The stream is left just after the 'I' of EI, or at its end when no EI was found.
            return visualImage;
        }
    }
}
