using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents PDF content stream. (PDF 32000-1:2008 - 7.8.2)
    /// </summary>
    public class PdfContentStream
    {
        #region Private fields

        private PdfGraphics mGraphics;

        #endregion

        #region Construction

        /// <summary>
        /// Initializes a new instance of the ContentStream class.
        /// </summary>
        public PdfContentStream(PdfGraphics graphics)
        {
            if (graphics == null)
            {
                throw (new ArgumentNullException("graphics"));
            }

            mGraphics = graphics;
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Writes a byte to the content stream at the current position.
        /// </summary>
        public void WriteByte(byte b)
        {
            // Every write goes directly to the stream that mGraphics holds at that moment, so
            // nothing is buffered in this class.
            mGraphics.ContentStream.InternalStream.WriteByte(b);
        }

        /// <summary>
        /// Writes a sequence of bytes to the content stream.
        /// </summary>
        public void WriteBytes(byte[] buffer)
        {
            if (buffer == null)
            {
                throw (new ArgumentNullException("buffer"));
            }

            WriteBytes(buffer, 0, buffer.Length);
        }

        /// <summary>
        /// Appends content stream operator to content stream.
        /// </summary>
        public void AddOperator(PdfContentStreamOperator op)
        {
            // The operator writes itself to the stream; a space keeps it apart from the next one.
            op.WriteTo(mGraphics.ContentStream.InternalStream);
            mGraphics.ContentStream.InternalStream.WriteByte((byte)' ');
        }

        /// <summary>
        /// Clears all content in the current content stream.
        /// </summary>
        public void Clear()
        {
            mGraphics.Reset();
        }

        /// <summary>
        /// Resets the PDF coordinate system.
        /// </summary>
        public void ResetPdfCoordinateSystem()
        {
            mGraphics.GraphicsContainer.ResetPdfCoordinateSystem();
        }

        /// <summary>
        /// Restores the visual coordinate system.
        /// </summary>
        public void RestoreVisualCoordinateSystem()
        {
            mGraphics.GraphicsContainer.RestoreVisualCoordinateSystem();
        }

        /// <summary>
        /// Writes a sequence of bytes to the content stream.
        /// </summary>
        public void WriteBytes(byte[] buffer, int offset, int count)
        {
            mGraphics.ContentStream.InternalStream.Write(buffer, offset, count);
        }

        /// <summary>(PDF 32000-1:2008 - 8.9.6.3)
        /// Closes, fills and then strokes the path object using
        /// either the nonzero winding number rule or the even-odd rule
        /// for determining the region to fill.
        /// This operator has same effect as the sequence h followed by (B or B*).
        /// </summary>
        public void CloseFillNonZeroStroke(PdfFillMode fillMode)
        {
            // Each operator keeps a trailing space, which keeps the next operand or operator apart
            // from it; any fill mode other than NonZeroWinding writes the even-odd form.
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, fillMode == PdfFillMode.NonZeroWinding ? "b " : "b* ");
        }

        /// <summary>(PDF 32000-1:2008 - 8.9.6.3)
        /// Fills and then strokes the path object using
        /// either the nonzero winding number rule or the even-odd rule
        /// for determining the region to fill.
        /// This operator has same effect as the sequence (f or f*) followed by S.
        /// </summary>
        public void FillNonZeroStroke(PdfFillMode fillMode)
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, fillMode == PdfFillMode.NonZeroWinding ? "B " : "B* ");
        }

        /// <summary>
        /// Designates the beginning of a marked-content sequence.
        /// </summary>
        public void BeginMarkedContentWithPropertyList(PdfCosName tag, PdfCosObject properties)
        {
            if (tag == null)
            {
                throw (new ArgumentNullException("tag"));
            }

            if (properties == null)
            {
                throw (new ArgumentNullException("properties"));
            }

            // Operands of BDC and DP can only be a name that refers to a resource, or an inline
            // dictionary, so other object types are rejected before anything is written.
            if (properties.Type != PdfCosObjectType.Name && properties.Type != PdfCosObjectType.Dictionary)
            {
                throw (new ArgumentOutOfRangeException("properties", "properties must be either a dictionary or a name object."));
            }

            // This wraps the same stream so that the name and the properties are serialized in
            // place ahead of the operator.
            SaveContext streamWrapper = new SaveContext(0, mGraphics.ContentStream.InternalStream, new PdfNoSecurityHandler(), false);

            tag.Save(streamWrapper, 0L);
            properties.Save(streamWrapper, 0L);

            // The leading space separates the operator from the serialized properties, which may
            // end without whitespace.
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, " BDC ");
        }

        /// <summary>
        /// Begins an inline image object.
        /// </summary>
        public void BeginInlineImage()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "BI ");
        }

        /// <summary>
        /// Designates the beginning of a marked-content sequence.
        /// </summary>
        public void BeginMarkedContent(PdfCosName tag)
        {
            if (tag == null)
            {
                throw (new ArgumentNullException("tag"));
            }

            string name = tag.Value;
            // The tag is converted by PdfSyntax before it is written next to BMC; the result
            // is used as it is returned.
            name = PdfSyntax.EscapeName(name, true);

            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, name + " BMC ");
        }

        /// <summary>
        /// Begins a text object.
        /// </summary>
        public void BeginText()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "BT ");
        }

        /// <summary>
        /// Begins a compatibility section.
        /// </summary>
        public void BeginCompatibilitySection()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "BX ");
        }

        /// <summary>
        /// Appends a Bezier curve.
        /// </summary>
        public void CCurveTo(double x1, double y1, double x2, double y2, double x3, double y3)
        {
            // The operands are written before the operator, following the postfix syntax of
            // content streams.
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { x1, y1, x2, y2, x3, y3 });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "c ");
        }

        /// <summary>
        /// Concatenates matrix to CTM.
        /// </summary>
        public void ConcatenateMatrix(double a, double b, double c, double d, double e, double f)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { a, b, c, d, e, f });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "cm ");
        }

        /// <summary>
        /// Sets the current color space to use for nonstroking operations.
        /// </summary>
        public void SetFillColorSpace(PdfColorSpace colorSpace)
        {
            if (colorSpace == null)
            {
                throw (new ArgumentNullException("colorSpace"));
            }

            // The color space is registered with the page resources, and the returned resource
            // name is written as the operand.
            String filename = mGraphics.GraphicsContainer.RegisterColorSpace(colorSpace);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, filename + " cs ");
        }

        /// <summary>
        /// Sets the current color space to use for stroking operations.
        /// </summary>
        public void SetStrokeColorSpace(PdfColorSpace colorSpace)
        {
            if (colorSpace == null)
            {
                throw (new ArgumentNullException("colorSpace"));
            }

            String filename = mGraphics.GraphicsContainer.RegisterColorSpace(colorSpace);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, filename + " CS ");
        }

        /// <summary>
        /// Sets dash pattern for all stroking operations.
        /// </summary>
        public void SetLineDashPattern(double dashPhase, double[] dashPattern)
        {
            // The brackets are always written, so a null or empty pattern gives "[]" with the
            // phase, which is a solid line.
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "[");
            if (dashPattern != null)
            {
                if (dashPattern.Length > 0)
                {
                    PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, dashPattern);
                }
            }
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "]");

            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { dashPhase });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "d ");
        }

        /// <summary>
        /// Draws image object.
        /// </summary>
        public void ShowImage(PdfImage image)
        {
            // The image is drawn through a resource name, so the image dictionary has to be
            // registered before Do refers to it.
            String noteText = mGraphics.GraphicsContainer.RegisterXObject(image.CosDictionary);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, noteText + " Do ");
        }

        /// <summary>
        /// Draws form xObject.
        /// </summary>
        public void ShowFormXObject(PdfFormXObject xObject)
        {
            String filename = mGraphics.GraphicsContainer.RegisterXObject(xObject.CosDictionary);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, filename + " Do ");
        }

        /// <summary>
        /// Designates a marked-content point with a property list.
        /// </summary>
        public void DefineMarkedContentPointWithPropertyList(PdfCosName tag, PdfCosObject properties)
        {
            if (tag == null)
            {
                throw (new ArgumentNullException("tag"));
            }

            if (properties == null)
            {
                throw (new ArgumentNullException("properties"));
            }

            if (properties.Type != PdfCosObjectType.Name && properties.Type != PdfCosObjectType.Dictionary)
            {
                throw (new ArgumentOutOfRangeException("properties", "properties must be either a dictionary or a name object."));
            }

            SaveContext streamWrapper = new SaveContext(0, mGraphics.ContentStream.InternalStream, new PdfNoSecurityHandler(), false);

            tag.Save(streamWrapper, 0L);
            properties.Save(streamWrapper, 0L);

            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, " DP ");
        }

        /// <summary>
        /// Ends an inline image.
        /// </summary>
        public void EndInlineImage()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "EI ");
        }

        /// <summary>
        /// Ends a marked-content sequence.
        /// </summary>
        public void EndMarkedContent()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "EMC ");
        }

        /// <summary>
        /// Ends a text object.
        /// </summary>
        public void EndText()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "ET ");
        }

        /// <summary>
        /// Ends a compatibility section.
        /// </summary>
        public void EndCompatibilitySection()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "EX ");
        }

        /// <summary>
        /// Fills the path using either the nonzero winding number rule or the
        /// even-odd rule for determining the region to fill.
        /// </summary>
        public void FillPath(PdfFillMode fillMode)
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, fillMode == PdfFillMode.NonZeroWinding ? "f " : "f* ");
        }

        /// <summary>
        /// Sets the color to gray for nonstroking operations.
        /// </summary>
        public void SetGrayFillColor(double g)
        {
            // Gray is clamped to the range 0..1; for example -0.2 is written as 0 and 1.5 as 1.
            g = g < 0 ? 0 : g > 1 ? 1 : g;

            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { g });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "g ");
        }

        /// <summary>
        /// Sets the color to gray for stroking operations.
        /// </summary>
        public void SetGrayStrokeColor(double g)
        {
            g = g < 0 ? 0 : g > 1 ? 1 : g;

            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { g });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "G ");
        }

        /// <summary>
        /// Sets the specified extended graphics state parameters from the specified graphics state parameter dictionary.
        /// </summary>
        public void SetExtendedGraphicsState(PdfExtendedGraphicState gs)
        {
            String noteText = mGraphics.GraphicsContainer.RegisterExtGState(gs);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, noteText + " gs ");
        }

        /// <summary>
        /// Closes subpath.
        /// </summary>
        public void CloseSubpath()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "h ");
        }

        /// <summary>
        /// Sets the flatness tolerance.
        /// </summary>
        public void SetFlatnessTolerance(double flatness)
        {
            // Flatness is clamped to the range 0..100, which is the range PDF allows for this
            // parameter.
            flatness = flatness < 0 ? 0 : flatness > 100 ? 100 : flatness;

            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { flatness });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "i ");
        }

        /// <summary>
        /// Begins the data for an inline image object.
        /// </summary>
        public void BeginInlineImageData()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "ID ");
        }

        /// <summary>
        /// Sets the line join style.
        /// </summary>
        public void SetLineJoin(PdfLineJoin lineJoin)
        {
            // The enum's integer value is written as the operand, so the enum numbering has to
            // match the PDF codes for join styles.
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { (int) lineJoin });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "j ");
        }

        /// <summary>
        /// Sets the line cap style.
        /// </summary>
        public void SetLineCap(PdfLineCap lineCap)
        {
            // As with the join, the cap enum values are written directly as the PDF cap codes.
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { (int) lineCap });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "J ");
        }

        /// <summary>
        /// Sets the color to CMYK for nonstroking operations.
        /// </summary>
        public void SetCmykFillColor(double c, double m, double y, double k)
        {
            // The CMYK components are written as given, with no clamping, unlike gray.
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { c, m, y, k });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "k ");
        }

        /// <summary>
        /// Sets the color to CMYK for stroking operations.
        /// </summary>
        public void SetCmykStrokeColor(double c, double m, double y, double k)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { c, m, y, k });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "K ");
        }

        /// <summary>
        /// Appends a straight line segment from the current point '(x, y)'
        /// to the specified location.
        /// </summary>
        public void LineTo(double x, double y)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { x, y });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "l ");
        }

        /// <summary>
        /// Begins a new subpath by moving the current point to coordinates.
        /// </summary>
        public void MoveTo(double x, double y)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { x, y });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "m ");
        }

        /// <summary>
        /// Sets the miter limit.
        /// </summary>
        public void SetMiterLimit(double miterLimit)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { miterLimit });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "M ");
        }

        /// <summary>
        /// Designates a marked-content point.
        /// </summary>
        public void DefineMarkedContentPoint(PdfCosName tag)
        {
            if (tag == null)
            {
                throw (new ArgumentNullException("tag"));
            }

            string name = tag.Value;
            name = PdfSyntax.EscapeName(name, true);

            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, name + " MP ");
        }

        /// <summary>
        /// Ends a path object without filling or stroking it.
        /// </summary>
        public void EndPath()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "n ");
        }

        /// <summary>
        /// Saves the current graphics state.
        /// </summary>
        public void SaveGraphicsState()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "q ");
        }

        /// <summary>
        /// Restores the graphics state by removing whichever graphics state
        /// has most recently been saved.
        /// </summary>
        public void RestoreGraphicsState()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Q ");
        }

        /// <summary>
        /// Appends a rectangle to the current path as a complete subpath,
        /// with Lower left corner (x, y).
        /// </summary>
        public void Rectangle(double x, double y, double width, double height)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { x, y, width, height });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "re ");
        }

        /// <summary>
        /// Sets the color to rgb for nonstroking operations.
        /// </summary>
        public void SetRgbFillColor(double r, double g, double b)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { r, g, b });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "rg ");
        }

        /// <summary>
        /// Sets the color to rgb for stroking operations.
        /// </summary>
        public void SetRgbStrokeColor(double r, double g, double b)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { r, g, b });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "RG ");
        }

        /// <summary>
        /// Closes and strokes the current path, the effect is equal to "h S".
        /// </summary>
        public void CloseAndStrokePath()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "s ");
        }

        /// <summary>
        /// Strokes the path.
        /// </summary>
        public void StrokePath()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "S ");
        }

        /// <summary>
        /// Sets the color for nonstroking operations in a device, CIE-based
        /// (other than ICCBased), or Indexed color space.
        /// </summary>
        public void SetFillColor(double[] color)
        {
            // The number of components has to match the current fill color space, which is set
            // with cs; it is not checked here.
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, color);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "sc ");
        }

        /// <summary>
        /// Sets the color for stroking operations in a device, CIE-based (other than ICCBased), or Indexed color space.
        /// </summary>
        public void SetStrokeColor(double[] color)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, color);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "SC ");
        }

        /// <summary>
        /// The overloaded operator can be used with and without a pattern.
        /// </summary>
        public void SetFillColorN(double[] color)
        {
            SetFillColorN(color, null);
        }

        /// <summary>
        /// The overloaded operator can be used with and without a pattern.
        /// </summary>
        public void SetFillColorN(PdfPattern pattern)
        {
            SetFillColorN(null, pattern);
        }

        /// <summary>
        /// Sets the color for nonstroking operations in a device, CIE-based, ICC, Indexed, Separation or DeviceN
        /// color spaces or to the specified pattern.
        /// </summary>
        public void SetFillColorN(double[] color, PdfPattern pattern)
        {
            // The color components come first and the pattern name last; for an uncolored pattern
            // both are written, giving for example "0.5 /P1 scn".
            if (color != null)
            {
                PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, color);
            }
            if (pattern != null)
            {
                // The pattern is added to the resources, and its name is written as the last
                // operand.
                String filename = mGraphics.GraphicsContainer.RegisterPattern(pattern);
                PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, filename + " ");
            }
            // When both the color and the pattern are null, "scn" is written with no operands.
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "scn ");
        }

        /// <summary>
        /// The overloaded operator can be used with and without a pattern.
        /// </summary>
        public void SetStrokeColorN(double[] color)
        {
            SetStrokeColorN(color, null);
        }

        /// <summary>
        /// The overloaded operator can be used with and without a pattern.
        /// </summary>
        public void SetStrokeColorN(PdfPattern pattern)
        {
            SetStrokeColorN(null, pattern);
        }

        /// <summary>
        /// Sets the color for stroking operations in a device, CIE-based, ICC, Indexed, Separation
        /// or DeviceN color spaces or to the specified pattern.
        /// </summary>
        public void SetStrokeColorN(double[] color, PdfPattern pattern)
        {
            if (color != null)
            {
                PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, color);
            }
            if (pattern != null)
            {
                String filename = mGraphics.GraphicsContainer.RegisterPattern(pattern);
                PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, filename + " ");
            }
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "SCN ");
        }

        /// <summary>
        /// Paints the area defined by shading pattern, clipped to the current clipping path.
        /// </summary>
        public void ShowShading(PdfShading sh)
        {
            if (sh == null)
            {
                throw (new ArgumentNullException("sh"));
            }

            // The shading is registered as a resource and painted through its name, which does not
            // involve any pattern.
            string noteText = mGraphics.GraphicsContainer.RegisterShading(sh);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, noteText + " sh ");
        }

        /// <summary>
        /// Moves to the start of next text line.
        /// </summary>
        public void MoveToStartOfNextTextLine()
        {
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "T* ");
        }

        /// <summary>
        /// Sets the character spacing.
        /// </summary>
        public void SetCharacterSpacing(double characterSpacing)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { characterSpacing });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Tc ");
        }

        /// <summary>
        /// Moves to the start of next line, offset [ tx ty ] from the start of the current line.
        /// </summary>
        public void MoveTextPosition(double tx, double ty)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { tx, ty });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Td ");
        }

        /// <summary>
        /// Moves to the start of next line, offset [ tx ty ] from the start of the current line
        /// and the leading parameter in the text state is set tp -ty.
        /// </summary>
        public void MoveTextPositionAndSetLeading(double tx, double ty)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { tx, ty });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "TD ");
        }

        /// <summary>
        /// Sets font and size of the text.
        /// </summary>
        public void SetTextFontAndSize(PdfFont font, double size)
        {
            if (font == null)
            {
                throw (new ArgumentNullException("font"));
            }

            // The font's resource name is written first and then the size, giving for example "/F1
            // 12 Tf".
            string noteText = mGraphics.GraphicsContainer.RegisterFont(font);
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, noteText + " ");
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { size });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Tf ");
        }

        /// <summary>
        /// Shows text string.
        /// </summary>
        public void ShowText(PdfCosBinaryString text)
        {
            if (text == null)
            {
                throw (new ArgumentNullException("text"));
            }

            // The string is serialized in PDF string syntax directly into the content stream
            // before Tj.
            SaveContext streamWrapper = new SaveContext(0, mGraphics.ContentStream.InternalStream, new PdfNoSecurityHandler(), false);

            text.Save(streamWrapper, 0L);

            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Tj ");
        }

        /// <summary>
        /// Shows text strings and spaces.
        /// </summary>
        public void ShowTextArray(PdfCosArray textArray)
        {
            if (textArray == null)
            {
                throw (new ArgumentNullException("textArray"));
            }

            SaveContext streamWrapper = new SaveContext(0, mGraphics.ContentStream.InternalStream, new PdfNoSecurityHandler(), false);

            textArray.Save(streamWrapper, 0L);

            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "TJ ");
        }

        /// <summary>
        /// Sets the text leading.
        /// </summary>
        public void SetTextLeading(double textLeading)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { textLeading });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "TL ");
        }

        /// <summary>
        /// Sets the text matrix.
        /// </summary>
        public void SetTextMatrix(double a, double b, double c, double d, double e, double f)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { a, b, c, d, e, f });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Tm ");
        }

        /// <summary>
        /// Sets the text render mode.
        /// </summary>
        public void SetTextRendering(PdfTextRenderingMode textRenderingMode)
        {
            // Render mode is written as an integer through the long writer, not as a real number.
            PdfSyntaxWriter.WriteIntegers(mGraphics.ContentStream.InternalStream, new long[] { (int) textRenderingMode });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Tr ");
        }

        /// <summary>
        /// Sets the text rise.
        /// </summary>
        public void SetTextRise(double textRise)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { textRise });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Ts ");
        }

        /// <summary>
        /// Sets the word spacing.
        /// </summary>
        public void SetWordSpacing(double wordSpacing)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { wordSpacing });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Tw ");
        }

        /// <summary>
        /// Sets the horizontal scaling.
        /// </summary>
        public void SetTextHorizontalScaling(double horizontalScaling)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { horizontalScaling });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "Tz ");
        }

        /// <summary>
        /// Appends a Bezier curve.
        /// </summary>
        public void VCurveTo(double x2, double y2, double x3, double y3)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { x2, y2, x3, y3 });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "v ");
        }

        /// <summary>
        /// Sets the line width for stroking operations.
        /// </summary>
        public void SetLineWidth(double lineWidth)
        {
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { lineWidth });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "w ");
        }

        /// <summary>
        /// Modifies the current clipping path by intersecting
        /// it with the current path.
        /// </summary>
        public void SetClipPath(PdfFillMode fillMode)
        {
            // W only marks the clip; it takes effect after the next painting operator, which is
            // usually "n", so it has to be followed by one.
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, fillMode == PdfFillMode.NonZeroWinding ? "W " : "W* ");
        }

        /// <summary>
        /// Append curved segment to current path.
        /// Final point replicated.
        /// </summary>
        public void YCurveTo(double x1, double y1, double x3, double y3)
        {
            // With y, the second control point is the same as the end point, so only the first
            // control point and the end point are passed.
            PdfSyntaxWriter.WriteReals(mGraphics.ContentStream.InternalStream, new double[] { x1, y1, x3, y3 });
            PdfSyntaxWriter.WriteText(mGraphics.ContentStream.InternalStream, "y ");
        }

        #endregion
    }
}
