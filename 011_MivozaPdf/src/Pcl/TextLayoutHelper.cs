using Mivoza.Pdf.Graphics;
using System;
using System.Collections.Generic;
using System.Text;

namespace Mivoza.Pdf.Pcl
{
    internal class TextLayoutHelper
    {
        /// <summary>
        /// Classifies text by script: 0 Latin-1 only, 1 other, 2 Hangul, 3 CJK ideographs, 4 kana.
        /// </summary>
        internal static int ClassifyScript(string text)
        {
            int script = 0;

            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] > '\u00FF' && script == 0)
                {
                    script = 1;
                }
                // Hangul and kana stop the scan at once, while ideographs can still be overridden
                // by later kana, since Japanese mixes both.
                if ((text[i] >= '\u1100' && text[i] <= '\u11FF') || (text[i] >= '\u3130' && text[i] <= '\u318F') || (text[i] >= '\uAC00' && text[i] <= '\uD7A3'))
                {
                    script = 2;
                    break;
                }
                if (text[i] >= '\u3400' && text[i] <= '\u9FFF')
                {
                    script = 3;
                }
                if (text[i] >= '\u3040' && text[i] <= '\u30FF')
                {
                    script = 4;
                    break;
                }
            }
            return script;
        }

        /// <summary>
        /// Picks a paint mode from what has a colour: 2 fill and stroke, 1 stroke only, 0 fill
        /// only, 3 none.
        /// </summary>
        internal static int TextRenderingMode(PdfPen pen, PdfBrush brush)
        {
            int result = 3;
            if (brush != null && brush.Color != null && pen != null && pen.Color != null)
            {
                result = 2;
            }
            else if (pen != null && pen.Color != null)
            {
                result = 1;
            }
            else if (brush != null && brush.Color != null)
            {
                result = 0;
            }
            return result;
        }

        internal static void AlignAnchor(string text, PdfFont font, PdfStringHorizontalAlign horizontalAlign, PdfStringVerticalAlign verticalAlign, ref double x, ref double y, double angle)
        {
            double textWidth = font.GetTextWidth(text);
            AlignAnchor(textWidth, font, horizontalAlign, verticalAlign, ref x, ref y, angle);
        }

        /// <summary>
        /// Moves the anchor point so the text aligns as requested, applying the shift along the
        /// rotation angle.
        /// </summary>
        internal static void AlignAnchor(double textWidth, PdfFont font, PdfStringHorizontalAlign horizontalAlign, PdfStringVerticalAlign verticalAlign, ref double x, ref double y, double angle)
        {
            double offsetX = 0.0;
            double offsetY = 0.0;

            if (verticalAlign == PdfStringVerticalAlign.Top)
            {
                // Top alignment shifts down by the font's DisableView height; Middle shifts by
                // half of it.
                offsetY = font.Extra;
            }
            if (verticalAlign == PdfStringVerticalAlign.Middle)
            {
                offsetY = font.Extra / 2.0;
            }
            if (verticalAlign == PdfStringVerticalAlign.Bottom)
            {
                offsetY = 0.0;
            }
            if (horizontalAlign == PdfStringHorizontalAlign.Left)
            {
                offsetX = 0.0;
            }
            if (horizontalAlign == PdfStringHorizontalAlign.Center)
            {
                offsetX = textWidth / 2.0;
            }
            if (horizontalAlign == PdfStringHorizontalAlign.Right)
            {
                offsetX = textWidth;
            }

            OffsetRotated(ref x, ref y, offsetX, offsetY, angle);
        }

        /// <summary>
        /// The shifted point is rotated about the original point by the angle, and the results are
        /// written back to x and y.
        /// </summary>
        internal static void OffsetRotated(ref double x, ref double y, double offsetX, double offsetY, double angle)
        {
            double shiftedX = x - offsetX;
            double shiftedY = y + offsetY;
            ContentStreamBuilder.RotatePoint(x, y, shiftedX, shiftedY, angle, out x, out y);
        }

        /// <summary>
        /// Breaks text into lines that fit the layout width; tabs count as four spaces.
        /// </summary>
        internal static List<string> SplitLines(string text, PdfFont font, PdfStringLayoutOptions layout)
        {
            List<string> lines = new List<string>();
            int length = 0;
            double width;
            StringBuilder stringBuilder = new StringBuilder(text);
            stringBuilder.Replace("\t", "    ");
            string remaining = stringBuilder.ToString();
            while (true)
            {
                width = layout.Width;
                // The small tolerance keeps text that fits exactly from wrapping because of
                // rounding.
                length = font.GetFittedTextLength(remaining, width + 0.0099999997764825821, layout);
                // A zero length means nothing more fits, which stops the loop even if text
                // remains.
                if (length == 0)
                {
                    break;
                }
                // A negative length is treated as its absolute value.
                if (length < 0)
                {
                    length = -length;
                }
                string line = remaining.Substring(0, length);
                lines.Add(line);
                if (length == remaining.Length)
                {
                    break;
                }
                remaining = remaining.Substring(length);
            }
            return lines;
        }

        /// <summary>
        /// Keeps only the lines that fit the layout height for the vertical alignment and returns
        /// the baseline of the first line in firstLineY.
        /// </summary>
        internal static List<string> FitLines(List<string> lines, PdfStringAppearanceOptions appearance, PdfStringLayoutOptions layout, out double firstLineY)
        {
            // firstLineY starts as NaN so the first line that fits can be detected.
            firstLineY = (0.0 / 0.0);
            double lineHeight = appearance.Font.Height;
            // A height of zero or less means every line is kept.
            bool unlimitedHeight = layout.Height <= 0.0;
            var visibleLines = new List<string>();

            if (layout.VerticalAlign == PdfStringVerticalAlign.Top)
            {
                firstLineY = appearance.Font.Extra;
                double scrollContentViewCoordinate = 0.0;
                for (int i = 0; i < lines.Count; i++)
                {
                    if (unlimitedHeight)
                    {
                        visibleLines.Add(lines[i]);
                    }
                    else
                    {
                        if (scrollContentViewCoordinate + lineHeight > layout.Height)
                        {
                            i = lines.Count;
                        }
                        else
                        {
                            visibleLines.Add(lines[i]);
                            scrollContentViewCoordinate += lineHeight;
                            // After the first line, line spacing adds the adjustment, so the first
                            // line never carries extra spacing.
                            if (i > 0)
                            {
                                lineHeight = appearance.Font.Height + layout.LineSpacingAdjustment;
                            }
                        }
                    }
                }
            }

            if (layout.VerticalAlign == PdfStringVerticalAlign.Middle)
            {
                double viewDirectory = appearance.Font.Extra;
                // The block height is one ascent plus (lines - 1) times the spaced line height,
                // and centering starts half the leftover space from the top.
                viewDirectory = viewDirectory + ((lines.Count - 1) * (lineHeight + layout.LineSpacingAdjustment));
                double scrollContentViewCoordinate = ((layout.Height - viewDirectory) / 2.0);
                double scrollDisplayHeight = lineHeight;
                for (int i = 0; i < lines.Count; i++)
                {
                    scrollDisplayHeight = i == 0 ? appearance.Font.Extra : lineHeight;
                    if (unlimitedHeight)
                    {
                        if (double.IsNaN(firstLineY))
                        {
                            firstLineY = scrollContentViewCoordinate + appearance.Font.Extra;
                        }
                        visibleLines.Add(lines[i]);
                    } 
                    else
                    {
                        // Lines that would start above the box when the block is taller than the
                        // box are skipped.
                        if (scrollContentViewCoordinate + lineHeight > appearance.Font.Extra)
                        {
                            if (double.IsNaN(firstLineY))
                            {
                                firstLineY = scrollContentViewCoordinate + appearance.Font.Extra;
                            }
                            if ((scrollContentViewCoordinate + scrollDisplayHeight) > layout.Height)
                            {
                                i = lines.Count;
                                continue;
                            }
                            visibleLines.Add(lines[i]);
                        }
                        scrollContentViewCoordinate = scrollContentViewCoordinate + scrollDisplayHeight;
                        if (i > 0)
                        {
                            lineHeight = appearance.Font.Height + layout.LineSpacingAdjustment;
                        }
                    }

                }
            }

            if (layout.VerticalAlign == PdfStringVerticalAlign.Bottom)
            {
                // Bottom alignment fills from the last line upward, inserting at the front to keep
                // the original order.
                double scrollContentViewCoordinate = layout.Height;
                for (int i = lines.Count - 1; i >= 0; i--)
                {
                    if (unlimitedHeight)
                    {
                        if (i == 0)
                        {
                            firstLineY = scrollContentViewCoordinate;
                        }
                        visibleLines.Insert(0, lines[i]);
                        scrollContentViewCoordinate = scrollContentViewCoordinate - lineHeight;
                    }
                    else
                    {
                        // Lines stop once the next one would reach above the top edge.
                        if (scrollContentViewCoordinate - appearance.Font.Extra > 0.0)
                        {
                            visibleLines.Insert(0, lines[i]);
                            scrollContentViewCoordinate = scrollContentViewCoordinate - lineHeight;
                            if (i == 0)
                            {
                                firstLineY = (scrollContentViewCoordinate + lineHeight);
                            }
                        }
                        else
                        {
                            firstLineY = (scrollContentViewCoordinate + lineHeight);
                            i = -1;
                            continue;
                        }
                        if (i > 0)
                        {
                            lineHeight = appearance.Font.Height + layout.LineSpacingAdjustment;
                        }
                    }
                }
            }
            return visibleLines;
        }

        /// <summary>
        /// Counts occurrences of a character; null text gives 0.
        /// </summary>
        internal static int CountChar(string text, char character)
        {
            int count = 0;
            if (text != null)
            {
                for (int i = 0; i < text.Length; i++)
                {
                    if (text[i] == character)
                    {
                        count++;
                    }
                }
            }
            return count;
        }
    }
}
