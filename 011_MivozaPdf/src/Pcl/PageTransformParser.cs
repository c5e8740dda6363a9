/*
 * Turns each parsed content-stream operator, given as a type plus a numeric operand array and a
 * list of object operands, into a typed operator object, and hands every operator it builds to the
 * page transform passed to the constructor. Numeric operands are read from slot 1 onward because
 * slot 0 carries their count. Operators that name a resource (colour spaces, shadings, XObjects,
 * fonts) are resolved against the parser's context, cast to a content-stream container. Inline
 * images are read from the work buffer, copied into a byte array and stored without a filter.
 * Operator types with no branch are dropped.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Transforms;


namespace Mivoza.Pdf.Pcl
{
    #region PageTransformParser
    /// <summary>
    /// This class represents the PageTransformParser.
    /// </summary>
    class PageTransformParser : PdfContentParser
    {
        #region Private Fields

        /// <summary>
        /// Port.
        /// </summary>
        private FontTextDecoder port;

        /// <summary>
        /// trans.
        /// </summary>
        private PdfPageTransform trans;

        #endregion

        #region Internals

        /// <summary>
        /// Every operator built by the parser is handed to this transform, so the transform's
        /// context must be set before parsing starts.
        /// </summary>
        internal PageTransformParser(PdfPageTransform Trans)
        {
            // The transform is kept for the parser's whole lifetime and receives operators in the
            // order HandleOperator is called, so its sequence follows the content stream.
            this.trans = Trans;
        }
        #endregion

        #region Overrides

        /// <summary>
        /// Handles the operator.
        /// </summary>
        /// <param name="operatorType">Type of the operator.</param>
        /// <param name="doubleOperands">The double operands.</param>
        /// <param name="objectOperands">The object operands.</param>
        public override void HandleOperator(PdfContentStreamOperatorType operatorType, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            // Each branch below assigns op at most once; the null check at the end decides whether
            // anything is forwarded.
            PdfContentStreamOperator op = null;

            // These operators take no operands, so only the type is recorded.
            if (operatorType == PdfContentStreamOperatorType.BeginText
                || operatorType == PdfContentStreamOperatorType.CloseFillEvenOddStroke
                || operatorType == PdfContentStreamOperatorType.BeginCompatibilitySection
                || operatorType == PdfContentStreamOperatorType.EndMarkedContent
                || operatorType == PdfContentStreamOperatorType.EndText
                || operatorType == PdfContentStreamOperatorType.EndCompatibilitySection
                || operatorType == PdfContentStreamOperatorType.FillNonZero
                || operatorType == PdfContentStreamOperatorType.FillNonZeroStroke
                || operatorType == PdfContentStreamOperatorType.FillEvenOddStroke
                || operatorType == PdfContentStreamOperatorType.FillNonZero2
                || operatorType == PdfContentStreamOperatorType.FillOddEven
                || operatorType == PdfContentStreamOperatorType.CloseSubpath
                || operatorType == PdfContentStreamOperatorType.EndPath
                || operatorType == PdfContentStreamOperatorType.SaveGraphicsState
                || operatorType == PdfContentStreamOperatorType.CloseFillNonZeroStroke
                || operatorType == PdfContentStreamOperatorType.RestoreGraphicsState
                || operatorType == PdfContentStreamOperatorType.Stroke
                || operatorType == PdfContentStreamOperatorType.CloseStroke
                || operatorType == PdfContentStreamOperatorType.MoveStartNextTextLine
                || operatorType == PdfContentStreamOperatorType.SetClipNonZero
                || operatorType == PdfContentStreamOperatorType.SetClipEvenOdd
                )
            {
                // The plain base operator carries only its type, so neither operand collection is
                // read for these operators.
                op = new PdfContentStreamOperator(operatorType);
            }
            else if (operatorType == PdfContentStreamOperatorType.CCurveTo)
            {
                // Operand slot 0 holds the operand count, so real operands start at index 1; a
                // curve with operands 10 20 30 40 50 60 arrives as [6, 10, 20, 30, 40, 50, 60].
                op = new PdfCCurveToOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4], doubleOperands[5], doubleOperands[6]);
            }
            else if (operatorType == PdfContentStreamOperatorType.ConcatenateMatrix)
            {
                // The six matrix values a b c d e f come from slots 1 to 6 in order; [6, 1, 0, 0,
                // 1, 100, 200] describes a translation by 100 horizontally and 200 vertically.
                op = new PdfConcatenateMatrixOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4], doubleOperands[5], doubleOperands[6]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetType3GlyphWidth)
            {
                // The glyph width operator takes its x and y widths from slots 1 and 2.
                op = new PdfSetType3GlyphWidthOperator(doubleOperands[1], doubleOperands[2]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetType3GlyphWidthAndBoundingBox)
            {
                // Width x and y, then the lower-left and upper-right bounding-box corners, fill
                // slots 1 to 6.
                op = new PdfSetType3GlyphWidthAndBoundingBoxOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4], doubleOperands[5], doubleOperands[6]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetGrayFill)
            {
                // The single gray level is passed on without a range check, so a value outside 0
                // to 1 reaches the operator unchanged.
                op = new PdfSetGrayFillOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetGrayStroke)
            {
                op = new PdfSetGrayStrokeOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetRgbFill)
            {
                // Red, green and blue come from slots 1, 2 and 3.
                op = new PdfSetRgbFillOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetRgbStroke)
            {
                op = new PdfSetRgbStrokeOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetCmykFill)
            {
                // Cyan, magenta, yellow and black come from slots 1 to 4.
                op = new PdfSetCmykFillOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetCmykStroke)
            {
                op = new PdfSetCmykStrokeOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetFlatnessTolerance)
            {
                // The flatness value is taken from slot 1 as given.
                op = new PdfSetFlatnessToleranceOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetLineJoin)
            {
                // The numeric operand is cast straight to the enum; a value outside the enum's
                // defined members is kept as it stands.
                op = new PdfSetLineJoinOperator((PdfLineJoin)doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetLineCap)
            {
                // The cast goes through the enum's integral type, so a fractional operand such as
                // 1.7 is truncated to 1 before becoming a line cap.
                op = new PdfSetLineCapOperator((PdfLineCap)doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.LineTo)
            {
                // The end point x and y are read from slots 1 and 2.
                op = new PdfLineToOperator(doubleOperands[1], doubleOperands[2]);
            }
            else if (operatorType == PdfContentStreamOperatorType.MoveTo)
            {
                // The new current point comes from slots 1 and 2.
                op = new PdfMoveToOperator(doubleOperands[1], doubleOperands[2]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetMiterLimit)
            {
                // The miter limit is forwarded as given.
                op = new PdfSetMiterLimitOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.Rectangle)
            {
                // The rectangle's x, y, width and height fill slots 1 to 4 in that order.
                op = new PdfRectangleOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetFillColor)
            {
                // The component count comes from slot 0, so the vector holds only the operands
                // actually supplied.
                double[] colorVector = new double[ColorComponentCount(doubleOperands)];
                // Copying starts at source index 1 to skip the count slot, so [1, 0.5] yields the
                // vector [0.5]; a count of 0 yields an empty vector rather than null.
                Array.Copy(doubleOperands, 1, colorVector, 0, colorVector.Length);
                op = new PdfSetFillColorOperator(colorVector);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetStrokeColor)
            {
                // Built exactly like the fill branch above: the same checked count and the same
                // copy from slot 1.
                double[] colorVector = new double[ColorComponentCount(doubleOperands)];
                Array.Copy(doubleOperands, 1, colorVector, 0, colorVector.Length);
                op = new PdfSetStrokeColorOperator(colorVector);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetFillColorN)
            {
                double[] colorVector = null;
                // With a count of zero the vector stays null, as happens when only a pattern name
                // is given.
                if (doubleOperands[0] > 0)
                {
                    // With a positive count the same checked copy as the plain colour branches is
                    // used.
                    colorVector = new double[ColorComponentCount(doubleOperands)];
                    Array.Copy(doubleOperands, 1, colorVector, 0, colorVector.Length);
                }

                PdfCosName patternID = null;
                if (objectOperands.Count > 0)
                {
                    // A first object operand that is not a name leaves the pattern id null.
                    patternID = objectOperands[0] as PdfCosName;
                }

                // Either argument may be null; numeric operands [2, 0.2, 0.4] with object operand
                // /P1 give both a two-value vector and the pattern name, while [0] with /P1 gives
                // only the name.
                op = new PdfSetFillColorNOperator(colorVector, patternID);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetStrokeColorN)
            {
                // The stroke variant repeats the fill logic: null vector for a zero count,
                // otherwise a checked copy.
                double[] colorVector = null;
                if (doubleOperands[0] > 0)
                {
                    colorVector = new double[ColorComponentCount(doubleOperands)];
                    Array.Copy(doubleOperands, 1, colorVector, 0, colorVector.Length);
                }

                // As in the fill branch, only a name object becomes the pattern id.
                PdfCosName patternID = null;
                if (objectOperands.Count > 0)
                {
                    patternID = objectOperands[0] as PdfCosName;
                }


                // Vector and pattern name may each be null, exactly as in the fill variant.
                op = new PdfSetStrokeColorNOperator(colorVector, patternID);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetCharacterSpacing)
            {
                // The character spacing value is read from slot 1.
                op = new PdfSetCharacterSpacingOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.MoveTextPosition)
            {
                // The text line offset tx and ty come from slots 1 and 2.
                op = new PdfMoveTextPositionOperator(doubleOperands[1], doubleOperands[2]);
            }
            else if (operatorType == PdfContentStreamOperatorType.MoveTextPositionSetLeading)
            {
                // Same two offsets as the plain move, passed to the variant that also sets
                // leading.
                op = new PdfMoveTextPositionSetLeadingOperator(doubleOperands[1], doubleOperands[2]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetTextLeading)
            {
                // The leading value is forwarded as given.
                op = new PdfSetTextLeadingOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetTextMatrix)
            {
                // The six text matrix values are read in the same slot order as the
                // concatenate-matrix branch.
                op = new PdfSetTextMatrixOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4], doubleOperands[5], doubleOperands[6]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetTextRendering)
            {
                // The cast to int truncates toward zero, so a mode operand of 2.9 becomes 2.
                op = new PdfSetTextRenderingOperator((int)doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetTextRise)
            {
                // The rise value comes from slot 1.
                op = new PdfSetTextRiseOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetWordSpacing)
            {
                // The word spacing value comes from slot 1.
                op = new PdfSetWordSpacingOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetTextHorizontalScaling)
            {
                // The horizontal scaling value is passed on as read, with no conversion from a
                // percentage.
                op = new PdfSetTextHorizontalScalingOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.VCurveTo)
            {
                // This curve variant takes only four numbers, two points, from slots 1 to 4.
                op = new PdfVCurveToOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetLineWidth)
            {
                // The line width is forwarded without a range check.
                op = new PdfSetLineWidthOperator(doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.YCurveTo)
            {
                // Like the other four-operand curve, it reads two points from slots 1 to 4.
                op = new PdfYCurveToOperator(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4]);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetFillColorSpace)
            {
                PdfCosName colorSpaceName = null;
                PdfCosObject colorSpace = null;
                if (objectOperands.Count > 0)
                {
                    // An operand that is not a name leaves colorSpaceName null, and the resource
                    // lookup below is then made with null.
                    colorSpaceName = objectOperands[0] as PdfCosName;
                    PdfContentStreamContainer tmp = this.context as PdfContentStreamContainer;
                    // A name with no entry in the resources is passed on as the name itself, so
                    // device colour spaces given by name still resolve.
                    colorSpace = tmp.GetColorSpaceResource(colorSpaceName);
                    if (colorSpace == null)
                    {
                        colorSpace = colorSpaceName;
                    }
                }

                // CreateFromCosColorSpace receives the resolved resource, the bare name, or null
                // when the operator had no object operand.
                op = new PdfSetFillColorSpaceOperator(colorSpaceName, PdfColorSpace.CreateFromCosColorSpace(colorSpace));
                // The colour-space operator keeps the container so it can later resolve the colour
                // space against the same resources.
                op.Context = this.context as PdfContentStreamContainer;
            }
            else if (operatorType == PdfContentStreamOperatorType.SetStrokeColorSpace)
            {
                PdfCosName colorSpaceName = null;
                PdfCosObject colorSpace = null;
                if (objectOperands.Count > 0)
                {
                    // Same name extraction and resource lookup as the fill colour-space branch.
                    colorSpaceName = objectOperands[0] as PdfCosName;
                    PdfContentStreamContainer tmp = this.context as PdfContentStreamContainer;
                    colorSpace = tmp.GetColorSpaceResource(colorSpaceName);
                    if (colorSpace == null)
                    {
                        colorSpace = colorSpaceName;
                    }
                }

                // The colour-space object is built the same way as for fill, including the
                // bare-name fallback.
                op = new PdfSetStrokeColorSpaceOperator(colorSpaceName, PdfColorSpace.CreateFromCosColorSpace(colorSpace));
                // The stroke operator also keeps the container, matching the fill branch.
                op.Context = this.context as PdfContentStreamContainer;
            }
            else if (operatorType == PdfContentStreamOperatorType.SetGraphicsState)
            {
                PdfCosName graphicsStateName = null;
                if (objectOperands.Count > 0)
                {
                    graphicsStateName = objectOperands[0] as PdfCosName;
                }

                // Only the name is recorded; unlike colour spaces and shadings, no resource is
                // looked up in this branch.
                op = new PdfSetGraphicsStateOperator(graphicsStateName);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetShading)
            {
                PdfCosName shadingName = null;
                PdfCosDictionaryContainer shading = null;
                if (objectOperands.Count > 0)
                {
                    // A non-name operand leaves shadingName null before the lookup.
                    shadingName = objectOperands[0] as PdfCosName;
                    PdfContentStreamContainer tmp = this.context as PdfContentStreamContainer;
                    // A shading resource that is not a dictionary container yields a null shading,
                    // but the name is still kept.
                    shading = tmp.GetShadingResource(shadingName) as PdfCosDictionaryContainer;
                }

                // The operator carries both the name and whatever dictionary container the lookup
                // produced.
                op = new PdfSetShadingOperator(shadingName, shading);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetRenderingIntent)
            {
                PdfCosName renderingIntent = null;
                if (objectOperands.Count > 0)
                {
                    renderingIntent = objectOperands[0] as PdfCosName;
                }

                // The intent name is kept as given, or null when missing or not a name.
                op = new PdfSetRenderingIntentOperator(renderingIntent);
            }
            else if (operatorType == PdfContentStreamOperatorType.BeginMarkedContentPropertyList)
            {
                PdfCosName markedContentTag = null;
                if (objectOperands.Count > 0)
                {
                    // A tag operand that is not a name leaves the tag null.
                    markedContentTag = objectOperands[0] as PdfCosName;
                }

                // The property list is read from object slot 1 even when slot 0 was missing, so a
                // marked-content operator with fewer than two object operands throws here.
                op = new PdfBeginMarkedContentPropertyListOperator(markedContentTag, objectOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.BeginMarkedContent)
            {
                PdfCosName markedContentTag = null;
                if (objectOperands.Count > 0)
                {
                    markedContentTag = objectOperands[0] as PdfCosName;
                }

                // This operator takes only the tag, so a single object operand is enough.
                op = new PdfBeginMarkedContentOperator(markedContentTag);
            }
            else if (operatorType == PdfContentStreamOperatorType.DefineMarkedContentPropertyList)
            {
                PdfCosName markedContentTag = null;
                if (objectOperands.Count > 0)
                {
                    markedContentTag = objectOperands[0] as PdfCosName;
                }
                // Like the property-list begin operator, the second object operand is passed
                // through unresolved.
                op = new PdfDefineMarkedContentPropertyListOperator(markedContentTag, objectOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.DefineMarkedContent)
            {
                PdfCosName markedContentTag = null;
                if (objectOperands.Count > 0)
                {
                    markedContentTag = objectOperands[0] as PdfCosName;
                }

                // Only the tag is kept for this point operator.
                op = new PdfDefineMarkedContentOperator(markedContentTag);
            }
            else if (operatorType == PdfContentStreamOperatorType.SetLineDashPattern)
            {
                PdfCosArray cosDashArray = null;
                if (objectOperands.Count > 0)
                {
                    cosDashArray = objectOperands[0] as PdfCosArray;
                }

                // A missing or non-array dash operand yields a null dash array rather than an
                // empty one.
                double[] dashArray = cosDashArray == null ? null : cosDashArray.ReadArrayData();
                // The dash phase comes from numeric slot 1 while the array is an object operand;
                // "[3 2] 1 d" gives dash array [3, 2] and phase 1.
                op = new PdfSetLineDashPatternOperator(dashArray, doubleOperands[1]);
            }
            else if (operatorType == PdfContentStreamOperatorType.DisplayXObject)
            {
                string subtype = null;
                // Unlike the neighbouring branches, the name is read without checking the operand
                // count, so an XObject operator with no object operand throws.
                PdfCosName resName = objectOperands[0] as PdfCosName;

                PdfContentStreamContainer container = this.context as PdfContentStreamContainer;
                // The XObject stream is looked up by name in the container's resources.
                PdfCosStream xObject = container.GetXObjectResource(resName);
                if (xObject != null)
                {
                    // The subtype is read as a string with null as the fallback, so the comparison
                    // below needs the exact name form "/Image".
                    subtype = xObject.GetKeyValueAsString("/Subtype", null);
                }

                // Only an explicit image subtype becomes an image operator; a missing resource or
                // any other subtype is treated as a form.
                if (subtype == "/Image")
                {
                    // The image operator receives the resolved stream itself, while the form
                    // operator gets only the name.
                    op = new PdfDisplayImageXObjectOperator(objectOperands[0] as PdfCosName, xObject);
                }
                else
                {
                    op = new PdfDisplayFormXObjectOperator(objectOperands[0] as PdfCosName);
                }
                // Form operators need the container to find their form stream when it is expanded
                // later.
                op.Context = container;
            }
            else if (operatorType == PdfContentStreamOperatorType.SetTextFontAndSize)
            {
                PdfCosName fontName = null;
                PdfFont font = null;
                if (objectOperands.Count > 0)
                {
                    fontName = objectOperands[0] as PdfCosName;
                    PdfContentStreamContainer tmp = this.context as PdfContentStreamContainer;
                    // Only a font dictionary found in the resources is loaded; otherwise the
                    // operator still carries the name and size with a null font.
                    PdfCosDictionary fontContainer = tmp.GetFontResource(fontName);
                    if (fontContainer != null)
                    {
                        font = PdfFont.Load(fontContainer);
                    }
                }

                // The font size is taken from numeric slot 1 whether or not the font resolved.
                PdfSetTextFontAndSizeOperator selectedPdfSetTextFontAndSizeOperator = new PdfSetTextFontAndSizeOperator(fontName, doubleOperands[1], font);
                selectedPdfSetTextFontAndSizeOperator.Context = this.context as PdfContentStreamContainer;
                // The port follows the most recent font selection and is cleared when the font
                // cannot be resolved, so it never refers to an earlier font.
                if (font != null)
                {
                    // The decoder is built from the loaded font's own dictionary.
                    port = new FontTextDecoder(font.CosDictionary, null);

                }
                else
                {
                    port = null;
                }
                op = selectedPdfSetTextFontAndSizeOperator;
            }
            else if (operatorType == PdfContentStreamOperatorType.ShowText)
            {
                PdfCosString showString = null;
                if (objectOperands.Count > 0)
                {
                    showString = objectOperands[0] as PdfCosString;
                }

                // A first operand that is not a string yields an operator with a null string.
                op = new PdfShowTextOperator(showString);
            }
            else if (operatorType == PdfContentStreamOperatorType.ShowText2)
            {
                PdfCosArray textArray = null;
                if (objectOperands.Count > 0)
                {
                    textArray = objectOperands[0] as PdfCosArray;
                }

                // The array operand is kept whole, with its strings and numeric adjustments
                // together.
                op = new PdfShowText2Operator(textArray);
            }
            else if (operatorType == PdfContentStreamOperatorType.ShowText3)
            {
                PdfCosString showString = null;
                if (objectOperands.Count > 0)
                {
                    showString = objectOperands[0] as PdfCosString;
                }
                // Same single-string handling as the plain show-text branch.
                op = new PdfShowText3Operator(showString);
            }
            else if (operatorType == PdfContentStreamOperatorType.ShowText4)
            {
                PdfCosString showString = null;
                if (objectOperands.Count > 0)
                {
                    showString = objectOperands[0] as PdfCosString;
                }

                // Word spacing and character spacing come from numeric slots 1 and 2, while the
                // string comes from the object operands.
                op = new PdfShowText4Operator(showString, doubleOperands[1], doubleOperands[2]);
            }
            else if (operatorType == PdfContentStreamOperatorType.BeginImage)
            {
                // The inline image header is read from the parser's work buffer before the image
                // data is consumed.
                PdfCosDictionary beginImageHeader = logID.ParseDictionary(workBuffer, 0L, 0);
                // The container and the parsed header are handed to HandleInlineImage, which
                // returns the image whose stream is copied below.
                PdfVisualImage image = this.HandleInlineImage(this.context as PdfContentStreamContainer, beginImageHeader, true);
                // The array is sized to the stream's length and the MemoryStream wraps it with
                // that fixed capacity, so WriteTo places the bytes directly in data.
                byte[] data = new byte[image.ImageStream.Length];
                MemoryStream stream = new MemoryStream(data);
                image.ImageStream.WriteTo(stream);
                // Image-mask data is inverted byte by byte; a byte 0x0F becomes 0xF0.
                if (image.IsImageMask)
                {
                    for (int i = 0; i < data.Length; i++)
                    {
                        // The bitwise complement is applied to whole bytes, so every bit of the
                        // mask flips, including padding bits at row ends.
                        data[i] = (byte)~data[i];
                    }
                }
                // The filter entry is removed because the stored bytes are the decoded image data.
                beginImageHeader[PdfNames.Filter] = null;
                // The operator keeps the edited header and the copied bytes, not the image object.
                op = new PdfBeginImageDataOperator(beginImageHeader, data);
            }

            // Types with no branch leave op null and are dropped from the output.
            if (op != null)
            {
                // OrderContext is called once per built operator, in the order the operators
                // arrive.
                this.trans.OrderContext(op);
            }
        }

        /// <summary>
        /// Returns the operand count stored in slot 0 and checks that it fits the array; for [3,
        /// 0.1, 0.2, 0.3] it returns 3. A fractional count is truncated.
        /// </summary>
        private static int ColorComponentCount(double[] operands)
        {
            // The count is kept as a double until the range check has passed.
            double count = operands[0];
            // A negative count, or one larger than the remaining slots, would overrun Array.Copy,
            // so it is rejected up front.
            if (count < 0 || count > operands.Length - 1)
            {
                throw new ArgumentException("Invalid number of color operands.");
            }
            // The range check runs before truncation, so with four slots a count of 2.5 is
            // accepted and returns 2.
            return (int)count;
        }

        #endregion

    }
    #endregion
}
