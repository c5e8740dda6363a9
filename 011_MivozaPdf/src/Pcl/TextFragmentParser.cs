using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Content parser that turns the text operators of a page into positioned text fragments, with
    /// one glyph outline per character, and recurses into form drawings.
    /// </summary>
    internal class TextFragmentParser : PdfContentParser
    {
        protected List<PdfTextFragment> outputCache;
        private PdfContentStreamOperatorType captionCache;
        /// <summary>
        /// Stack of the form streams currently being parsed, shared with nested parsers so a form
        /// that draws itself, directly or indirectly, is skipped instead of recursing without end.
        /// </summary>
        private List<PdfCosStream> activeForms;

        public TextFragmentParser()
        {
            this.outputCache = new List<PdfTextFragment>();
            this.captionCache = PdfContentStreamOperatorType.Stroke;
            this.activeForms = new List<PdfCosStream>();
        }

        internal TextFragmentParser(PdfGraphicsState initialState)
            : base(initialState)
        {
            this.outputCache = new List<PdfTextFragment>();
            this.captionCache = PdfContentStreamOperatorType.Stroke;
            this.activeForms = new List<PdfCosStream>();
        }

        internal List<PdfTextFragment> OpenPage
        {
            get { return this.outputCache; }
        }

        /// <summary>
        /// Only the text, state and drawing operators handled here change state; any other operator
        /// still records itself as the last operator seen.
        /// </summary>
        public override void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            if (!this.IsValidOperator(op, doubleOperands, objectOperands))
            {
                return;
            }

            ContentParseState scope = this.context as ContentParseState;
            PdfGraphicsState state = this.graphicsState.Peek();
            if (op == PdfContentStreamOperatorType.SaveGraphicsState)
            {
                // The pushed state is a copy, so changes made before the matching restore never
                // reach the saved state.
                this.graphicsState.Push(new PdfGraphicsState(state));
            }
            else if (op == PdfContentStreamOperatorType.RestoreGraphicsState)
            {
                this.graphicsState.Pop();
            }
            else if (op == PdfContentStreamOperatorType.ConcatenateMatrix)
            {
                this.HandleConcatenateMatrix(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.BeginText)
            {
                this.HandleBeginText(state);
            }
            else if (op == PdfContentStreamOperatorType.SetTextMatrix)
            {
                this.HandleSetTextMatrix(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.MoveTextPosition)
            {
                this.HandleMoveTextPosition(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.MoveTextPositionSetLeading)
            {
                this.HandleMoveTextPositionSetLeading(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.MoveStartNextTextLine)
            {
                this.HandleMoveStartNextTextLine(state);
            }
            else if (op == PdfContentStreamOperatorType.SetCharacterSpacing)
            {
                this.HandleSetCharacterSpacing(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetWordSpacing)
            {
                this.HandleSetWordSpacing(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetTextHorizontalScaling)
            {
                this.HandleSetTextHorizontalScaling(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetTextLeading)
            {
                this.HandleSetTextLeading(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetTextRendering)
            {
                this.HandleSetTextRendering(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.SetTextRise)
            {
                this.HandleSetTextRise(state, doubleOperands);
            }
            else if (op == PdfContentStreamOperatorType.BeginImage)
            {
                // Inline images are passed to the image handler with the current resources, so
                // their data is consumed rather than read as text operators.
                this.HandleInlineImage(new PdfContentStreamContainer(scope.OrderContext as PdfCosDictionaryContainer), null, false);
            }
            else if (op == PdfContentStreamOperatorType.DisplayXObject)
            {
                scope = this.context as ContentParseState;
                PdfCosDictionary resources = scope.OrderContext;
                PdfCosName xObjectName = objectOperands[0] as PdfCosName;
                PdfCosStream xObject = this.FindXObjectInResources(resources, xObjectName);
                if (xObject != null)
                {
                    string subtype = xObject.GetKeyValueAsString("/Subtype", "");
                    // Only form drawings are parsed; image drawings carry no text. A form already
                    // on the active stack is ignored.
                    if ((subtype == "/Form") && !this.activeForms.Contains(xObject))
                    {
                        PdfCosArray matrixArray = xObject[PdfNames.Matrix] as PdfCosArray;
                        PdfMatrix formMatrix;
                        if (matrixArray != null)
                        {
                            formMatrix = new PdfMatrix(matrixArray.ReadArrayData());
                            // The state is copied before the form matrix is applied, so the page
                            // state stays unchanged after the form ends.
                            state = new PdfGraphicsState(state);
                            state.CTM.Multiply(formMatrix);
                        }

                        // A nested parser is used so the form's fragments are gathered on their
                        // own and then appended after the page's earlier fragments.
                        StyledTextFragmentParser formParser = new StyledTextFragmentParser(state);
                        ((TextFragmentParser)formParser).activeForms = this.activeForms;
                        this.activeForms.Add(xObject);
                        // The form points back to the current resources while it is parsed, so
                        // lookups the form cannot resolve can fall back to the outer resources;
                        // the link is cleared afterwards.
                        xObject[PdfNames.Parent] = resources;
                        scope.OrderContext = xObject;
                        formParser.Context = scope;
                        try
                        {
                            formParser.ParseContent(xObject.DecodedStream, true, true);
                        }
                        finally
                        {
                            // Removal happens in the finally block, so a form that fails to parse
                            // does not stay on the active stack and block later uses of the same
                            // form.
                            this.activeForms.RemoveAt(this.activeForms.Count - 1);
                        }

                        xObject[PdfNames.Parent] = null;
                        scope.OrderContext = resources;
                        for (int fragmentIndex = 0; fragmentIndex < formParser.OpenPage.Count; fragmentIndex++)
                        {
                            this.outputCache.Add(formParser.OpenPage[fragmentIndex]);
                        }
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.SetTextFontAndSize)
            {
                scope = this.context as ContentParseState;
                state.FontSize = doubleOperands[1];
                PdfCosName fontName = objectOperands[0] as PdfCosName;
                // A missing or non-name font operand leaves an empty font id, and the font
                // dictionary is resolved from the resources in effect now.
                state.FontDictionaryID = fontName != null ? fontName.Value : "";
                state.FontDictionary = this.FindFontInResources(scope.OrderContext, fontName);
                if (state.FontDictionary != null)
                {
                    // Decoders and metrics are cached per font dictionary for the whole scope, so
                    // each font is prepared once even when it is selected many times.
                    if (!scope.FormatCondition.ContainsKey(state.FontDictionary))
                    {
                        scope.FormatCondition[state.FontDictionary] = new FontTextDecoder(state.FontDictionary, scope.SelectProcess);
                    }

                    if (!scope.CloseDialog.ContainsKey(state.FontDictionary))
                    {
                        PdfFontMetrics fontMetrics = PdfFontMetrics.CreateFromFontDictionary(state.FontDictionary, scope.FormatCondition[state.FontDictionary].FontEncoding);
                        // Fonts without metrics still get a decoder, but their fragments get no
                        // glyph outlines, advance or text from CleanStore.
                        if (fontMetrics != null)
                        {
                            scope.CloseDialog[state.FontDictionary] = fontMetrics;
                        }
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.ShowText)
            {
                PdfCosString textString = objectOperands[0] as PdfCosString;
                this.NavigateGroup(state, this.context as ContentParseState, textString, op);
            }
            else if (op == PdfContentStreamOperatorType.ShowText3)
            {
                // The quote operators move to the next line before showing text; the double-quote
                // form sets word and character spacing first.
                this.HandleMoveStartNextTextLine(state);
                PdfCosString textString = objectOperands[0] as PdfCosString;
                this.NavigateGroup(state, this.context as ContentParseState, textString, op);
            }
            else if (op == PdfContentStreamOperatorType.ShowText4)
            {
                state.WordSpacing = doubleOperands[0];
                state.CharacterSpacing = doubleOperands[1];
                this.HandleMoveStartNextTextLine(state);
                PdfCosString textString = objectOperands[0] as PdfCosString;
                this.NavigateGroup(state, this.context as ContentParseState, textString, op);
            }
            else if (op == PdfContentStreamOperatorType.ShowText2)
            {
                PdfCosArray textArray = objectOperands[0] as PdfCosArray;
                scope = this.context as ContentParseState;
                // Text shown before any usable font is selected is dropped.
                if ((state.FontDictionary != null) && scope.FormatCondition.ContainsKey(state.FontDictionary))
                {
                    List<PdfTextGlyph> glyphs = new List<PdfTextGlyph>();
                    FontTextDecoder fontDecoder = scope.FormatCondition[state.FontDictionary];
                    double offset = 0.0D;
                    double trailingOffset = 0.0D;
                    int itemIndex;
                    PdfCosString textItem;
                    List<PdfTextGlyph> itemGlyphs;
                    int glyphIndex;
                    PdfCosNumber adjustment;
                    // Numbers in the array are kerning adjustments in thousandths of text space.
                    // They add up into offset, which each following glyph stores as its starting
                    // shift.
                    for (itemIndex = 0; itemIndex < textArray.Length; itemIndex++)
                    {
                        textItem = textArray[itemIndex] as PdfCosString;
                        if (textItem != null)
                        {
                            itemGlyphs = fontDecoder.DecodeGlyphs(textItem.BinaryValue);
                            for (glyphIndex = 0; glyphIndex < itemGlyphs.Count; glyphIndex++)
                            {
                                // Corner 0 X holds the accumulated kerning until CleanStore, which
                                // subtracts it from the pen position and overwrites the corner.
                                itemGlyphs[glyphIndex].GlyphCorners[0].X = offset;
                            }

                            // Only adjustments after the last string are still pending here, so
                            // they are applied to the line matrix after layout.
                            trailingOffset = 0.0D;
                            glyphs.AddRange(itemGlyphs);
                        }
                        else
                        {
                            adjustment = textArray[itemIndex] as PdfCosNumber;
                            if (adjustment != null)
                            {
                                offset += adjustment.Value;
                                trailingOffset += adjustment.Value;
                            }
                        }
                    }

                    PdfMatrix textMatrix = new PdfMatrix(state.CTM);
                    textMatrix.Multiply(state.Tm);
                    PdfPoint scale = new PdfPoint(textMatrix.XScale, textMatrix.YScale);
                    PdfTextFragment fragment = new PdfTextFragment();
                    fragment.FontSize = state.FontSize;
                    fragment.TransformedFontSize = state.FontSize * scale.Y;
                    fragment.PostScriptFontName = state.GetBaseFontName();
                    fragment.OrderContext = state.FontDictionary;
                    fragment.Glyphs = new PdfTextGlyphCollection(glyphs);
                    this.outputCache.Add(fragment);
                    this.SelectMenuItem(fragment, state);
                    if (scope.CloseDialog.ContainsKey(state.FontDictionary))
                    {
                        PdfFontMetrics fontMetrics = scope.CloseDialog[state.FontDictionary];
                        this.CleanStore(fragment, state, fontMetrics, scope.DeployLine);
                    }

                    if (trailingOffset != 0.0D)
                    {
                        // Pending trailing adjustments move the pen left for positive values. For
                        // example, 100 at size 12 moves it by -1.2 units.
                        state.Tlm.Translate(-trailingOffset * state.FontSize / 1000.0D * state.HorizontalScaling, 0.0D);
                    }
                }
            }

            this.captionCache = op;
        }

        /// <summary>
        /// Lays out a single string with the current font and adds it to the output. It does
        /// nothing when no decoder is cached for the font.
        /// </summary>
        protected internal virtual void NavigateGroup(PdfGraphicsState state, ContentParseState scope, PdfCosString text, PdfContentStreamOperatorType operatorType)
        {
            byte[] bytes = text.BinaryValue;
            if ((state.FontDictionary != null) && scope.FormatCondition.ContainsKey(state.FontDictionary))
            {
                FontTextDecoder fontDecoder = scope.FormatCondition[state.FontDictionary];
                List<PdfTextGlyph> glyphs = fontDecoder.DecodeGlyphs(bytes);
                PdfMatrix textMatrix = new PdfMatrix(state.CTM);
                textMatrix.Multiply(state.Tm);
                PdfPoint scale = new PdfPoint(textMatrix.XScale, textMatrix.YScale);
                PdfTextFragment fragment = new PdfTextFragment();
                fragment.FontSize = state.FontSize;
                fragment.TransformedFontSize = state.FontSize * scale.Y;
                fragment.PostScriptFontName = state.GetBaseFontName();
                fragment.OrderContext = state.FontDictionary;
                fragment.Glyphs = new PdfTextGlyphCollection(glyphs);
                this.outputCache.Add(fragment);
                this.SelectMenuItem(fragment, state);
                if (scope.CloseDialog.ContainsKey(state.FontDictionary))
                {
                    PdfFontMetrics fontMetrics = scope.CloseDialog[state.FontDictionary];
                    this.CleanStore(fragment, state, fontMetrics, scope.DeployLine);
                }
            }
        }

        /// <summary>
        /// Hook for subclasses to attach paint information to a fragment. The base class adds none.
        /// </summary>
        protected virtual void SelectMenuItem(PdfTextFragment fragment, PdfGraphicsState state)
        {
        }

        /// <summary>
        /// Lays out glyph outlines in device space, moves the text line matrix past the string, and
        /// builds the fragment text, inserting spaces where gaps are wide.
        /// </summary>
        protected void CleanStore(PdfTextFragment fragment, PdfGraphicsState state, PdfFontMetrics fontMetrics, PdfTextExtractionOptions options)
        {
            PdfTextGlyphCollection glyphs = fragment.Glyphs;
            double position = 0.0D;
            double advance = 0.0D;
            // An ascent of 1 or less is treated as missing, and 750 thousandths of the size is
            // used for the box height.
            double ascent = fontMetrics.Ascent > 1.0D ? fontMetrics.Ascent : 750.0D;
            double scale = state.FontSize / 1000.0D;
            double[] positions = new double[glyphs.Count * 2];
            PdfMatrix matrix = new PdfMatrix(state.CTM);
            matrix.Multiply(state.Tlm);
            matrix.Translate(0.0D, state.TextRise);
            PdfPoint[] corners = null;
            int glyphIndex;
            for (glyphIndex = 0; glyphIndex < glyphs.Count; glyphIndex++)
            {
                corners = glyphs[glyphIndex].GlyphCorners;
                // Advance is in thousandths of text space. Character spacing is converted into the
                // same unit; for example, 0.5 at size 10 adds 50.
                advance = fontMetrics.GetGlyphWidth(glyphs[glyphIndex].DisconnectEditor) + state.CharacterSpacing * 1000.0D / state.FontSize;
                // Word spacing applies only to a single-byte code 32 that decodes to a space.
                if ((glyphs[glyphIndex].DisconnectEditor == 32) && (glyphs[glyphIndex].Text == " "))
                {
                    advance += state.WordSpacing * 1000.0D / state.FontSize;
                }

                // Each glyph records a start and an advance in pairs, so later steps can measure
                // the gap between neighbours.
                positions[2 * glyphIndex] = position - corners[0].x;
                positions[2 * glyphIndex + 1] = advance;
                corners[0].x = (position - corners[0].x) * scale * state.HorizontalScaling;
                corners[0].y = 0.0D;
                corners[1].x = corners[0].x + advance * scale * state.HorizontalScaling;
                corners[1].y = 0.0D;
                corners[2].x = corners[1].x;
                corners[2].y = ascent * scale;
                corners[3].x = corners[0].x;
                corners[3].y = ascent * scale;
                glyphs[glyphIndex].Width = advance * scale;
                position += advance;
                matrix.TransformPoints(corners);
            }

            double totalAdvance = 0.0D;
            if (glyphs.Count > 0)
            {
                // The line advance is the last glyph's start plus its advance. An empty string
                // does not move the pen.
                totalAdvance = positions[positions.Length - 2] + positions[positions.Length - 1];
            }

            state.Tlm.Translate(totalAdvance * scale * state.HorizontalScaling, 0.0D);
            if ((options != null) && (options.BuildNode != null))
            {
                positions = this.FilterGlyphsInArea(glyphs, options.BuildNode, options.IncludePartialMatches, positions);
            }

            System.Text.StringBuilder text = new System.Text.StringBuilder();
            List<int> spaceIndices = new List<int>();
            for (int positionIndex = 0; positionIndex < positions.Length; positionIndex += 2)
            {
                // A gap of more than 170 thousandths between the end of one glyph and the start of
                // the next counts as a word break, unless either side is already a space.
                if ((positionIndex != 0) && ((positions[positionIndex] - (positions[positionIndex - 2] + positions[positionIndex - 1])) > 170.0D) && ((glyphs[positionIndex / 2].Text != " ") && (glyphs[(positionIndex - 2) / 2].Text != " ")))
                {
                    text.Append(" ");
                    spaceIndices.Add(positionIndex / 2);
                }

                text.Append(glyphs[positionIndex / 2].Text);
            }

            for (int spaceIndex = 0; spaceIndex < spaceIndices.Count; spaceIndex++)
            {
                // Each earlier insertion shifts the later indices by one, so the loop index is
                // added to keep them aligned.
                this.InsertSpaceGlyph(glyphs, spaceIndices[spaceIndex] + spaceIndex);
            }

            fragment.Text = text.ToString();
        }

        /// <summary>
        /// Builds a space glyph that spans the gap between its neighbours. At index 0 its box runs
        /// from X 0 to the first glyph.
        /// </summary>
        private void InsertSpaceGlyph(PdfTextGlyphCollection glyphs, int index)
        {
            PdfTextGlyph spaceGlyph = new PdfTextGlyph() { Text = " ", DisconnectEditor = 0, QuoteOptions = 1, GlyphCorners = new PdfPoint[4] { new PdfPoint(), new PdfPoint(), new PdfPoint(), new PdfPoint() } };
            if (index == 0)
            {
                spaceGlyph.GlyphCorners[0].X = 0.0D;
                spaceGlyph.GlyphCorners[0].Y = glyphs[0].GlyphCorners[0].Y;
                spaceGlyph.GlyphCorners[1].X = glyphs[0].GlyphCorners[0].X;
                spaceGlyph.GlyphCorners[1].Y = glyphs[0].GlyphCorners[0].Y;
                spaceGlyph.GlyphCorners[2].X = glyphs[0].GlyphCorners[3].X;
                spaceGlyph.GlyphCorners[2].Y = glyphs[0].GlyphCorners[3].Y;
                spaceGlyph.GlyphCorners[3].X = 0.0D;
                spaceGlyph.GlyphCorners[3].Y = glyphs[0].GlyphCorners[3].Y;
            }
            else
            {
                spaceGlyph.GlyphCorners[0].X = glyphs[index - 1].GlyphCorners[1].X;
                spaceGlyph.GlyphCorners[0].Y = glyphs[index - 1].GlyphCorners[1].Y;
                spaceGlyph.GlyphCorners[1].X = glyphs[index].GlyphCorners[0].X;
                spaceGlyph.GlyphCorners[1].Y = glyphs[index].GlyphCorners[0].Y;
                spaceGlyph.GlyphCorners[2].X = glyphs[index].GlyphCorners[3].X;
                spaceGlyph.GlyphCorners[2].Y = glyphs[index].GlyphCorners[3].Y;
                spaceGlyph.GlyphCorners[3].X = glyphs[index - 1].GlyphCorners[2].X;
                spaceGlyph.GlyphCorners[3].Y = glyphs[index - 1].GlyphCorners[2].Y;
            }

            glyphs.ShowTemplate(index, spaceGlyph);
        }

        /// <summary>
        /// Keeps the glyphs inside the area. All four corners must be inside, or, when partial
        /// matches are allowed, any one corner. Removed glyphs are taken out of the collection, and
        /// the returned pairs match the remaining glyphs.
        /// </summary>
        private double[] FilterGlyphsInArea(PdfTextGlyphCollection glyphs, PdfStandardRectangle area, bool includePartialMatches, double[] positions)
        {
            int glyphIndex;
            int cornerIndex;
            int cornersInside = 0;
            List<double> filtered = new List<double>(positions.Length);
            // The walk goes backwards so removing a glyph does not shift the glyphs still to be
            // checked. Inserting at the front keeps the pairs in their original order.
            for (glyphIndex = glyphs.Count - 1; glyphIndex >= 0; glyphIndex--)
            {
                cornersInside = 0;
                for (cornerIndex = 0; cornerIndex < glyphs[glyphIndex].GlyphCorners.Length; cornerIndex++)
                {
                    if (area.IsPointInRectangle(glyphs[glyphIndex].GlyphCorners[cornerIndex]))
                    {
                        cornersInside++;
                        if (includePartialMatches)
                        {
                            break;
                        }
                    }
                }

                if ((cornersInside == 4) || ((cornersInside > 0) && (includePartialMatches != false)))
                {
                    filtered.Insert(0, positions[2 * glyphIndex]);
                    filtered.Insert(1, positions[2 * glyphIndex + 1]);
                }
                else
                {
                    glyphs.DisableActivator(glyphIndex);
                }
            }

            positions = filtered.ToArray();
            if (positions.Length > 0)
            {
                // Starts are rebased to the first kept glyph, so the gap test does not see a gap
                // before it.
                double origin = positions[0];
                for (glyphIndex = 0; glyphIndex < positions.Length; glyphIndex += 2)
                {
                    positions[glyphIndex] -= origin;
                }
            }

            return positions;
        }
    }
}
