/*
 * Builds text fragments that carry paint styles. HandleOperator sends colour-space, colour, matrix
 * and line-style operators to handlers that each receive the top of the graphics-state stack, and
 * passes every other operator to the base text parser. SelectMenuItem, an override of the base
 * parser, reads a graphics state's rendering mode, colours, line width, cap and join to attach a
 * brush, a pen or both to a fragment. The line settings matter only to the pen, which is made only
 * for stroking modes.
 */
using System.Collections.Generic;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Content;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Extends the text parser to track colour, line width, cap and join, so each fragment carries
    /// the brush and pen it would be painted with.
    /// </summary>
    internal class StyledTextFragmentParser : TextFragmentParser
    {
        public StyledTextFragmentParser()
        {
        }

        /// <summary>
        /// Passes the given state to the base parser as its starting graphics state.
        /// </summary>
        internal StyledTextFragmentParser(PdfGraphicsState initialState)
            : base(initialState)
        {
        }

        /// <summary>
        /// Colour and line operators update the current state here; all other operators go to the
        /// base parser.
        /// </summary>
        public override void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            // Operators that fail the base validity check are dropped here, so they neither change
            // the state nor reach the base parser.
            if (!this.IsValidOperator(op, doubleOperands, objectOperands))
            {
                return;
            }

            // The colour-space handlers need the OrderContext from this parse state, and the cast
            // assumes the context is a ContentParseState.
            ContentParseState scope = this.context as ContentParseState;
            // Each handler receives the state at the top of the stack, so its change belongs to
            // the current save level.
            PdfGraphicsState state = this.graphicsState.Peek();
            if (op == PdfContentStreamOperatorType.SetStrokeColorSpace)
            {
                // The operand is cast with as, so an operand that is not a name reaches the
                // handler as null.
                this.HandleSetStrokeColorSpace(state, scope.OrderContext, objectOperands[0] as PdfCosName);
            }
            else if (op == PdfContentStreamOperatorType.SetFillColorSpace)
            {
                this.HandleSetFillColorSpace(state, scope.OrderContext, objectOperands[0] as PdfCosName);
            }
            else if ((op == PdfContentStreamOperatorType.SetStrokeColor) || (op == PdfContentStreamOperatorType.SetStrokeColorN))
            {
                // The plain and N forms of the stroke colour operator share one handler, and the
                // fill forms below do the same.
                this.HandleSetStrokeColor(state, doubleOperands);
            }
            else if ((op == PdfContentStreamOperatorType.SetFillColor) || (op == PdfContentStreamOperatorType.SetFillColorN))
            {
                this.HandleSetFillColor(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetRgbStroke)
            {
                this.HandleSetRgbStroke(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetRgbFill)
            {
                this.HandleSetRgbFill(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetCmykStroke)
            {
                this.HandleSetCmykStroke(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetCmykFill)
            {
                this.HandleSetCmykFill(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetGrayStroke)
            {
                this.HandleSetGrayStroke(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetGrayFill)
            {
                this.HandleSetGrayFill(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.ConcatenateMatrix)
            {
                // The matrix operator is taken over here as well, even though it sets neither
                // colour nor line style.
                this.HandleConcatenateMatrix(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetLineWidth)
            {
                this.HandleSetLineWidth(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetLineCap)
            {
                this.HandleSetLineCap(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetLineJoin)
            {
                this.HandleSetLineJoin(state, doubleOperands);
            }
            else
            {
                // Any operator not matched above keeps the base parser's behaviour unchanged.
                base.HandleOperator(op, doubleOperands, objectOperands);
            }
        }

        protected override void SelectMenuItem(PdfTextFragment fragment, PdfGraphicsState state)
        {
            // A brush is set only for rendering modes that fill. When no fill colour space or
            // colour is set, the fragment has no brush.
            if ((state.TextRenderingMode == PdfTextRenderingMode.FillText) || (state.TextRenderingMode == PdfTextRenderingMode.FillAndClipText) || (state.TextRenderingMode == PdfTextRenderingMode.FillStrokeText) || (state.TextRenderingMode == PdfTextRenderingMode.FillStrokeAndClipText))
            {
                if ((state.FillColorSpace != null) && (state.FillColor != null))
                {
                    if (state.FillColorSpace.Type == PdfColorSpaceType.Pattern)
                    {
                        // CreateColor's result is cast with as, so the pattern brush gets null if
                        // the colour is not a PdfPatternColor.
                        fragment.Brush = new PdfPatternBrush(state.FillColorSpace.CreateColor(state.FillColor) as PdfPatternColor);
                    }
                    else
                    {
                        // Every colour space other than Pattern turns the raw fill components into
                        // a colour for a plain brush.
                        fragment.Brush = new PdfBrush(state.FillColorSpace.CreateColor(state.FillColor));
                    }
                }
            }

            // A pen is set only for modes that stroke, using the current line width, cap and join.
            // Fill-and-stroke modes get both.
            if ((state.TextRenderingMode == PdfTextRenderingMode.StrokeText) || (state.TextRenderingMode == PdfTextRenderingMode.StrokeAndClipText) || (state.TextRenderingMode == PdfTextRenderingMode.FillStrokeText) || (state.TextRenderingMode == PdfTextRenderingMode.FillStrokeAndClipText))
            {
                if ((state.StrokeColorSpace != null) && (state.StrokeColor != null))
                {
                    if (state.StrokeColorSpace.Type == PdfColorSpaceType.Pattern)
                    {
                        // The pen width is the line width in the state passed in, and the pattern
                        // pen is chosen by the same colour-space test as the brush.
                        fragment.Pen = new PdfPatternPen(state.StrokeColorSpace.CreateColor(state.StrokeColor) as PdfPatternColor, state.LineWidth);
                    }
                    else
                    {
                        fragment.Pen = new PdfPen(state.StrokeColorSpace.CreateColor(state.StrokeColor), state.LineWidth);
                    }

                    // Cap and join are copied after construction because the pen constructors take
                    // only colour and width, and this runs for both pen kinds.
                    fragment.Pen.LineCap = state.LineCap;
                    fragment.Pen.LineJoin = state.LineJoin;
                }
            }
        }
    }
}
