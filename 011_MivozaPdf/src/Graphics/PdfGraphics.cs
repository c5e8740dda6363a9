using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Graphics.FormattedContent;
using Mivoza.Pdf.Graphics.Svg;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a drawing surface that allows drawing basic shapes, text, images, etc.
    /// </summary>
    public class PdfGraphics
    {
        #region Fields

        /// <summary>
        /// Container that holds this PdfGraphics.
        /// </summary>
        protected PdfContentStreamContainer graphicsContainer;

        /// <summary>
        /// Content stream of PdfGraphics.
        /// </summary>
        private PdfCosStream contentStream;

        /// <summary>
        /// Graphics state stack.
        /// </summary>
        private Stack<PdfGraphicsState> graphicsStates;
        #endregion

        #region Methods

        #region Internal Methods

        /// <summary>
        /// Internal constructor.
        /// </summary>
        /// <param name="graphicsContainer">The container for this PdfGraphics.</param>
        internal PdfGraphics(PdfContentStreamContainer graphicsContainer)
        {
            this.graphicsContainer = graphicsContainer;

            this.graphicsStates = new Stack<PdfGraphicsState>();

            PdfGraphicsState pdfGraphicsState = new PdfGraphicsState();

            //set graphics state values to values that are never used,
            //so the first actual draw operation writes its own values
            pdfGraphicsState.DashPhase = 99999999; //reset
            pdfGraphicsState.DashPattern = new double[] { }; //reset
            pdfGraphicsState.LineCap = (PdfLineCap)99999; //reset
            pdfGraphicsState.LineJoin = (PdfLineJoin)99999; //reset

            //push graphics state to stack
            this.graphicsStates.Push(pdfGraphicsState);

            this.contentStream = new PdfCosStream();

            this.contentStream.InternalStream = new PdfBlockStream();
            // The stream is marked for rebuild, so its written content is picked up when the
            // document is saved.
            this.contentStream.RebuildTreeNode = true;
        }

        /// <summary>
        /// Gets the container for this PdfGraphics.
        /// </summary>
        internal PdfContentStreamContainer GraphicsContainer
        {
            get
            {
                return this.graphicsContainer;
            }
        }

        /// <summary>
        /// Gets or sets the content stream of this PdfGraphics.
        /// </summary>
        internal PdfCosStream ContentStream
        {
            get
            {
                return this.contentStream;
            }
            set
            {
                this.contentStream = value;
            }
        }

        /// <summary>
        /// Gets the current graphics state.
        /// </summary>
        internal PdfGraphicsState CurrentGraphicsState
        {
            get
            {
                return this.graphicsStates.Peek();
            }
        }

        /// <summary>
        /// Called when a graphics group ends; page graphics override it.
        /// </summary>
        internal virtual void AfterGraphicsGroupEnd()
        {
        }

        /// <summary>
        /// Clears the content and the graphics state stack.
        /// </summary>
        internal virtual void Reset()
        {
            // The content is cleared to an uncompressed, empty stream. The filter entry is removed
            // so that it does not describe data that no longer exists.
            this.contentStream[PdfNames.Filter] = null;
            if (this.contentStream.InternalStream != null)
            {
                this.contentStream.InternalStream.SetLength(0);
            }
            else
            {
                this.contentStream.InternalStream = new PdfBlockStream();
            }

            // After a reset, the stack holds a fresh default state. It does not hold the
            // placeholder values that the constructor sets.
            this.graphicsStates.Clear();
            this.graphicsStates.Push(new PdfGraphicsState());
        }

        #endregion

        #region Protected Methods

        #endregion

        #region Public Methods

        /// <summary>
        /// Draws a line.
        /// </summary>
        /// <param name="pen">Pen to draw the line.</param>
        /// <param name="x1">The x-coordinate of the first point.</param>
        /// <param name="y1">The y-coordinate of the first point.</param>
        /// <param name="x2">The x-coordinate of the second point.</param>
        /// <param name="y2">The y-coordinate of the second point.</param>
        public void DrawLine(PdfPen pen, double x1, double y1, double x2, double y2)
        {
            // Lines are stroke-only, so a null pen draws nothing.
            if (pen != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);

                ContentStreamBuilder.AddLine(this.contentStream.InternalStream, x1, y1, x2, y2);
                ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
            }
        }

        /// <summary>
        /// Draws a line.
        /// </summary>
        /// <param name="pen">Pen to draw the line.</param>
        /// <param name="pt1">The first point.</param>
        /// <param name="pt2">The second point.</param>
        public void DrawLine(PdfPen pen, PdfPoint pt1, PdfPoint pt2)
        {
            this.DrawLine(pen, pt1.X, pt1.Y, pt2.X, pt2.Y);
        }

        /// <summary>
        /// Draws a rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        public void DrawRectangle(PdfPen pen, double x, double y, double width, double height)
        {
            this.DrawRectangle(pen, null, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws a rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawRectangle(PdfPen pen, double x, double y, double width, double height, double rotation)
        {
            this.DrawRectangle(pen, null, x, y, width, height, rotation);
        }

        /// <summary>
        /// Draws a rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        public void DrawRectangle(PdfBrush brush, double x, double y, double width, double height)
        {
            this.DrawRectangle(null, brush, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws a rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawRectangle(PdfBrush brush, double x, double y, double width, double height, double rotation)
        {
            this.DrawRectangle(null, brush, x, y, width, height, rotation);
        }

        /// <summary>
        /// Draws a rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        public void DrawRectangle(PdfPen pen, PdfBrush brush, double x, double y, double width, double height)
        {
            this.DrawRectangle(pen, brush, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws a rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawRectangle(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double rotation)
        {
            // The pen and brush are written only as changes against the current state; either may
            // be null and is then skipped.
            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

                ContentStreamBuilder.AddRotatedRectangle(this.contentStream.InternalStream, x, y, width, height, rotation);

                // The closing operator depends on what was supplied: pen plus brush fills and
                // strokes, pen alone strokes, brush alone fills.
                if (pen != null && brush != null)
                {
                    ContentStreamBuilder.FillStrokePath(this.contentStream.InternalStream);
                }
                else if (pen != null)
                {
                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                }
                else
                {
                    ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                }
            }
        }

        /// <summary>
        /// Draws a round-cornered rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="ellipseWidth">The width of corner ellipse bounding rectangle.</param>
        /// <param name="ellipseHeight">The height of corner ellipse bounding rectangle.</param>
        public void DrawRoundRectangle(PdfPen pen, double x, double y, double width, double height, double ellipseWidth, double ellipseHeight)
        {
            this.DrawRoundRectangle(pen, null, x, y, width, height, ellipseWidth, ellipseHeight, 0);
        }

        /// <summary>
        /// Draws a round-cornered rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="ellipseWidth">The width of corner ellipse bounding rectangle.</param>
        /// <param name="ellipseHeight">The height of corner ellipse bounding rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawRoundRectangle(PdfPen pen, double x, double y, double width, double height, double ellipseWidth, double ellipseHeight, double rotation)
        {
            this.DrawRoundRectangle(pen, null, x, y, width, height, ellipseWidth, ellipseHeight, rotation);
        }

        /// <summary>
        /// Draws a round-cornered rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="ellipseWidth">The width of corner ellipse bounding rectangle.</param>
        /// <param name="ellipseHeight">The height of corner ellipse bounding rectangle.</param>
        public void DrawRoundRectangle(PdfBrush brush, double x, double y, double width, double height, double ellipseWidth, double ellipseHeight)
        {
            this.DrawRoundRectangle(null, brush, x, y, width, height, ellipseWidth, ellipseHeight, 0);
        }

        /// <summary>
        /// Draws a round-cornered rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="ellipseWidth">The width of corner ellipse bounding rectangle.</param>
        /// <param name="ellipseHeight">The height of corner ellipse bounding rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawRoundRectangle(PdfBrush brush, double x, double y, double width, double height, double ellipseWidth, double ellipseHeight, double rotation)
        {
            this.DrawRoundRectangle(null, brush, x, y, width, height, ellipseWidth, ellipseHeight, rotation);
        }

        /// <summary>
        /// Draws a round-cornered rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="ellipseWidth">The width of corner ellipse bounding rectangle.</param>
        /// <param name="ellipseHeight">The height of corner ellipse bounding rectangle.</param>
        public void DrawRoundRectangle(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double ellipseWidth, double ellipseHeight)
        {
            this.DrawRoundRectangle(pen, brush, x, y, width, height, ellipseWidth, ellipseHeight, 0);
        }

        /// <summary>
        /// Draws a round-cornered rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the rectangle.</param>
        /// <param name="brush">Brush to fill the rectangle.</param>
        /// <param name="x">The x-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="y">The y-coordinate of upper-left corner of the rectangle.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        /// <param name="ellipseWidth">The width of corner ellipse bounding rectangle.</param>
        /// <param name="ellipseHeight">The height of corner ellipse bounding rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawRoundRectangle(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double ellipseWidth, double ellipseHeight, double rotation)
        {
            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

                ContentStreamBuilder.AddEllipticRoundedRectangle(this.contentStream.InternalStream, x, y, width, height, ellipseWidth, ellipseHeight, rotation);

                if (pen != null && brush != null)
                {
                    ContentStreamBuilder.FillStrokePath(this.contentStream.InternalStream);
                }
                else if (pen != null)
                {
                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                }
                else
                {
                    ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                }
            }
        }

        /// <summary>
        /// Draws a path.
        /// </summary>
        /// <param name="pen">Pen to draw the path.</param>
        /// <param name="path">A path to draw.</param>
        public void DrawPath(PdfPen pen, PdfPath path)
        {
            this.DrawPath(pen, null, path);
        }

        /// <summary>
        /// Draws a path.
        /// </summary>
        /// <param name="brush">Brush to fill the path.</param>
        /// <param name="path">A path to draw.</param>
        public void DrawPath(PdfBrush brush, PdfPath path)
        {
            this.DrawPath(null, brush, path);
        }

        /// <summary>
        /// Draws a path.
        /// </summary>
        /// <param name="brush">Brush to fill the path.</param>
        /// <param name="path">A path to draw.</param>
        /// <param name="fillMode">The area to fill.</param>
        public void DrawPath(PdfBrush brush, PdfPath path, PdfFillMode fillMode)
        {
            this.DrawPath(null, brush, path, fillMode);
        }

        /// <summary>
        /// Draws a path.
        /// </summary>
        /// <param name="pen">Pen to draw the path.</param>
        /// <param name="brush">Brush to fill the path.</param>
        /// <param name="path">A path to draw.</param>
        public void DrawPath(PdfPen pen, PdfBrush brush, PdfPath path)
        {
            this.DrawPath(pen, brush, path, PdfFillMode.NonZeroWinding);
        }

        /// <summary>
        /// Draws a path.
        /// </summary>
        /// <param name="pen">Pen to draw the path.</param>
        /// <param name="brush">Brush to fill the path.</param>
        /// <param name="path">A path to draw.</param>
        /// <param name="fillMode">The area to fill.</param>
        public void DrawPath(PdfPen pen, PdfBrush brush, PdfPath path, PdfFillMode fillMode)
        {
            // A null path is rejected even when pen and brush are both null and nothing would be
            // drawn.
            if (path == null)
            {
                throw new ArgumentNullException("path", "path cannot be null.");
            }

            // With neither pen nor brush, nothing is written, not even the path.
            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

                path.Operators.WriteTo(this.contentStream.InternalStream);

                // Pen plus brush strokes and fills in one operator; even-odd fill mode uses the
                // even-odd variant.
                if (pen != null && brush != null)
                {
                    if (fillMode == PdfFillMode.NonZeroWinding)
                    {
                        ContentStreamBuilder.FillStrokePath(this.contentStream.InternalStream);
                    }
                    else
                    {
                        ContentStreamBuilder.FillStrokePathEvenOdd(this.contentStream.InternalStream);
                    }
                }
                else if (pen != null)
                {
                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                }
                else
                {
                    if (fillMode == PdfFillMode.NonZeroWinding)
                    {
                        ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                    }
                    else
                    {
                        ContentStreamBuilder.FillPathEvenOdd(this.contentStream.InternalStream);
                    }
                }
            }
        }

        /// <summary>
        /// Draws an ellipse.
        /// </summary>
        /// <param name="pen">Pen to draw the ellipse.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="width">The width of the bounding rectangle.</param>
        /// <param name="height">The height of the bounding rectangle.</param>
        public void DrawEllipse(PdfPen pen, double x, double y, double width, double height)
        {
            this.DrawEllipse(pen, null, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws an ellipse.
        /// </summary>
        /// <param name="pen">Pen to draw the ellipse.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="width">The width of the bounding rectangle.</param>
        /// <param name="height">The height of the bounding rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawEllipse(PdfPen pen, double x, double y, double width, double height, double rotation)
        {
            this.DrawEllipse(pen, null, x, y, width, height, rotation);
        }

        /// <summary>
        /// Draws an ellipse.
        /// </summary>
        /// <param name="brush">Brush to fill the ellipse.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="width">The width of the bounding rectangle.</param>
        /// <param name="height">The height of the bounding rectangle.</param>
        public void DrawEllipse(PdfBrush brush, double x, double y, double width, double height)
        {
            this.DrawEllipse(null, brush, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws an ellipse.
        /// </summary>
        /// <param name="brush">Brush to fill the ellipse.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="width">The width of the bounding rectangle.</param>
        /// <param name="height">The height of the bounding rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawEllipse(PdfBrush brush, double x, double y, double width, double height, double rotation)
        {
            this.DrawEllipse(null, brush, x, y, width, height, rotation);
        }

        /// <summary>
        /// Draws an ellipse.
        /// </summary>
        /// <param name="pen">Pen to draw the ellipse.</param>
        /// <param name="brush">Brush to fill the ellipse.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="width">The width of the bounding rectangle.</param>
        /// <param name="height">The height of the bounding rectangle.</param>
        public void DrawEllipse(PdfPen pen, PdfBrush brush, double x, double y, double width, double height)
        {
            this.DrawEllipse(pen, brush, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws an ellipse.
        /// </summary>
        /// <param name="pen">Pen to draw the ellipse.</param>
        /// <param name="brush">Brush to fill the ellipse.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle.</param>
        /// <param name="width">The width of the bounding rectangle.</param>
        /// <param name="height">The height of the bounding rectangle.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that rectangle is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawEllipse(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double rotation)
        {
            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

                ContentStreamBuilder.AddEllipse(this.contentStream.InternalStream, x, y, width, height, rotation);

                if (pen != null && brush != null)
                {
                    ContentStreamBuilder.FillStrokePath(this.contentStream.InternalStream);
                }
                else if (pen != null)
                {
                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                }
                else
                {
                    ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                }
            }
        }

        /// <summary>
        /// Draws an arc covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the arc.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the arc. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the arc in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawArc(PdfPen pen, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawArc(pen, null, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws an arc covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the arc.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the arc. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the arc in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawArc(PdfPen pen, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            this.DrawArc(pen, null, x, y, width, height, startAngle, sweepAngle, rotation);
        }

        /// <summary>
        /// Draws an arc covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the arc.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the arc. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the arc in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawArc(PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawArc(null, brush, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws an arc covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the arc.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the arc. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the arc in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawArc(PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            this.DrawArc(null, brush, x, y, width, height, startAngle, sweepAngle, rotation);
        }

        /// <summary>
        /// Draws an arc covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the arc.</param>
        /// <param name="brush">Brush to fill the arc.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the arc. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the arc in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawArc(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawArc(pen, brush, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws an arc covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the arc.</param>
        /// <param name="brush">Brush to fill the arc.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the arc. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the arc in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawArc(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

                // The last argument picks the shape: 0 is an open arc here, 1 a pie in DrawPie and
                // 2 a chord in DrawChord.
                ContentStreamBuilder.AddArc(this.contentStream.InternalStream, x, y, width, height, startAngle, sweepAngle, rotation, 0);

                if (pen != null && brush != null)
                {
                    ContentStreamBuilder.FillStrokePath(this.contentStream.InternalStream);
                }
                else if (pen != null)
                {
                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                }
                else
                {
                    ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                }
            }
        }

        /// <summary>
        /// Draws a pie covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the pie.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the pie. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the pie in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawPie(PdfPen pen, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawPie(pen, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws a pie covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the pie.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the pie. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the pie in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawPie(PdfPen pen, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            this.DrawPie(pen, null, x, y, width, height, startAngle, sweepAngle, rotation);
        }

        /// <summary>
        /// Draws a pie covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the pie.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the pie. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the pie in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawPie(PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawPie(brush, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws a pie covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the pie.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the pie. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the pie in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawPie(PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            this.DrawPie(null, brush, x, y, width, height, startAngle, sweepAngle, rotation);
        }

        /// <summary>
        /// Draws a pie covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the pie.</param>
        /// <param name="brush">Brush to fill the pie.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the pie. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the pie in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawPie(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawPie(pen, brush, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws a pie covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the pie.</param>
        /// <param name="brush">Brush to fill the pie.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the pie. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the pie in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawPie(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

                ContentStreamBuilder.AddArc(this.contentStream.InternalStream, x, y, width, height, startAngle, sweepAngle, rotation, 1);

                if (pen != null && brush != null)
                {
                    ContentStreamBuilder.FillStrokePath(this.contentStream.InternalStream);
                }
                else if (pen != null)
                {
                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                }
                else
                {
                    ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                }
            }
        }

        /// <summary>
        /// Draws a chord covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the chord.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the chord. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the chord in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawChord(PdfPen pen, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawChord(pen, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws a chord covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the chord.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the chord. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the chord in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawChord(PdfPen pen, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            this.DrawChord(pen, null, x, y, width, height, startAngle, sweepAngle, rotation);
        }

        /// <summary>
        /// Draws a chord covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the chord.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the chord. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the chord in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawChord(PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawChord(brush, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws a chord covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="brush">Brush to fill the chord.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the chord. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the chord in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawChord(PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            this.DrawChord(null, brush, x, y, width, height, startAngle, sweepAngle, rotation);
        }

        /// <summary>
        /// Draws a chord covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the chord.</param>
        /// <param name="brush">Brush to fill the chord.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the chord. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the chord in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        public void DrawChord(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle)
        {
            this.DrawChord(pen, brush, x, y, width, height, startAngle, sweepAngle, 0);
        }

        /// <summary>
        /// Draws a chord covering the entire height of the bounding rectangle.
        /// </summary>
        /// <param name="pen">Pen to draw the chord.</param>
        /// <param name="brush">Brush to fill the chord.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the bounding rectangle of the ellipse.</param>
        /// <param name="width">The width of the bounding rectangle of the ellipse.</param>
        /// <param name="height">The height of the bounding rectangle of the ellipse.</param>
        /// <param name="startAngle">The starting angle of the chord. 0 is on the positive x-axis.</param>
        /// <param name="sweepAngle">The extent of the chord in degrees. Positive values for sweepAngle indicate counterclockwise measurement.
        /// Negative values indicate clockwise measurement.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that ellipse is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawChord(PdfPen pen, PdfBrush brush, double x, double y, double width, double height, double startAngle, double sweepAngle, double rotation)
        {
            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

                ContentStreamBuilder.AddArc(this.contentStream.InternalStream, x, y, width, height, startAngle, sweepAngle, rotation, 2);

                if (pen != null && brush != null)
                {
                    ContentStreamBuilder.FillStrokePath(this.contentStream.InternalStream);
                }
                else if (pen != null)
                {
                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                }
                else
                {
                    ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                }
            }
        }

        /// <summary>
        /// Draws a Bézier spline defined by four points.
        /// </summary>
        /// <param name="pen">Pen to draw the Bézier spline.</param>
        /// <param name="pt1">The starting point.</param>
        /// <param name="pt2">The first control point.</param>
        /// <param name="pt3">The second control point.</param>
        /// <param name="pt4">The ending point.</param>
        public void DrawBezier(PdfPen pen, PdfPoint pt1, PdfPoint pt2, PdfPoint pt3, PdfPoint pt4)
        {
            this.DrawBezier(pen, pt1.X, pt1.Y, pt2.X, pt2.Y, pt3.X, pt3.Y, pt4.X, pt4.Y);
        }

        /// <summary>
        /// Draws a Bézier spline defined by four points.
        /// </summary>
        /// <param name="pen">Pen to draw the Bézier spline.</param>
        /// <param name="x1">The x-coordinate of the starting point.</param>
        /// <param name="y1">The y-coordinate of the starting point.</param>
        /// <param name="x2">The x-coordinate of the first control point.</param>
        /// <param name="y2">The y-coordinate of the first control point.</param>
        /// <param name="x3">The x-coordinate of the second control point.</param>
        /// <param name="y3">The y-coordinate of the second control point.</param>
        /// <param name="x4">The x-coordinate of the ending point.</param>
        /// <param name="y4">The y-coordinate of the ending point.</param>
        public void DrawBezier(PdfPen pen, double x1, double y1, double x2, double y2, double x3, double y3, double x4, double y4)
        {
            if (pen != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);

                ContentStreamBuilder.AddArcCurve(this.contentStream.InternalStream, x1, y1, x2, y2, x3, y3, x4, y4);
                ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
            }
        }

        /// <summary>
        /// Draws the image into mivoza.pdf.graphics.PdfGraphics provided, specified x, y coordinate,
        /// width and height.
        /// </summary>
        /// <param name="image">The image to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the image.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the image.</param>
        /// <param name="width">The width of the image. A value of zero or less is computed from the image aspect ratio.</param>
        /// <param name="height">The height of the image. A value of zero or less is computed from the image aspect ratio.</param>
        /// <returns>Actual size of the drawn image.</returns>
        public PdfSize DrawImage(PdfImage image, double x, double y, double width, double height)
        {
            return this.DrawImage(image, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws the image into mivoza.pdf.graphics.PdfGraphics provided, specified x, y coordinate,
        /// width, height and rotation.
        /// </summary>
        /// <param name="image">The image to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the image.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the image.</param>
        /// <param name="width">The width of the image. A value of zero or less is computed from the image aspect ratio.</param>
        /// <param name="height">The height of the image. A value of zero or less is computed from the image aspect ratio.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that image is not rotated. Positive rotation is clockwise,
        /// negative rotation is counter clockwise.</param>
        /// <returns>Actual size of the drawn image.</returns>
        public PdfSize DrawImage(PdfImage image, double x, double y, double width, double height, double rotation)
        {
            return this.DrawImage(image, x, y, width, height, rotation, PdfFlipDirection.NoFlip);
        }

        /// <summary>
        /// Draws the provided image into graphics with the specified x, y coordinate, width, height, rotation and flip direction.
        /// </summary>
        /// <param name="image">The image to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the image.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the image.</param>
        /// <param name="width">The width of the image. A value of zero or less is computed from the image aspect ratio.</param>
        /// <param name="height">The height of the image. A value of zero or less is computed from the image aspect ratio.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that image is not rotated. Positive rotation is clockwise,
        /// negative rotation is counter clockwise.</param>
        /// <param name="flipDirection">Direction to flip the image.Image is flipped (mirrored) in directions specified before rotation.</param>
        /// <returns>Actual size of the drawn image.</returns>
        public PdfSize DrawImage(PdfImage image, double x, double y, double width, double height, double rotation, PdfFlipDirection flipDirection)
        {
            if (image == null)
            {
                throw new ArgumentNullException("image", "image cannot be null");
            }

            if (width == 0 && height == 0)
            {
                throw new ArgumentOutOfRangeException("Image width and image height cannot be both zero");
            }

            PdfSize returnImageSize = new PdfSize(width, height);

            //calculate aspect ratio
            double aspectRatio = (double)image.OrientedWidth / (double)image.OrientedHeight;

            if (width < 0 && height < 0)
            {
                width = -width;
                height = -height;

                returnImageSize.Width = width;
                returnImageSize.Height = height;

                double testHeight = width / aspectRatio;

                if (testHeight > height)
                {
                    width = height * aspectRatio;
                    returnImageSize.Width = width;
                }
                else
                {
                    height = testHeight;
                    returnImageSize.Height = height;
                }
            }
            else if (height <= 0)
            {
                height = width / aspectRatio;

                returnImageSize.Height = height;
            }
            else if (width <= 0)
            {
                width = height * aspectRatio;

                returnImageSize.Width = width;
            }

            if (image.Orientation == ImageOrientation.logID)
            {
                // The image is registered once per container under a resource name. Repeated draws
                // refer to it by that name.
                string imageName = this.graphicsContainer.RegisterXObject(image.ImageObject);

                // Each constant is -1 when its flag is set and 1 otherwise. The names cross over:
                // the horizontal constant follows VerticalFlip.
                int horizontalFlipConstant = (flipDirection & PdfFlipDirection.VerticalFlip) == PdfFlipDirection.VerticalFlip ? -1 : 1;
                int verticalFlipConstant = (flipDirection & PdfFlipDirection.HorizontalFlip) == PdfFlipDirection.HorizontalFlip ? -1 : 1;

                // Width and height are passed again as the scale factors, because an image is
                // drawn onto a unit square.
                ContentStreamBuilder.DrawXObject(this.contentStream.InternalStream, imageName, x, y, width, height, rotation, width, height, horizontalFlipConstant, verticalFlipConstant);
            }
            else
            {
                // Other image orientations are wrapped in a form XObject and drawn through
                // DrawFormXObject, which applies the same flip and rotation.
                PdfFormXObject formXObject = new PdfFormXObject(image);
                this.DrawFormXObject(formXObject, x, y, width, height, rotation, flipDirection);
            }

            return returnImageSize;
        }

        /// <summary>
        /// Draws provided stencil mask into mivoza.pdf.graphics.PdfGraphics using foreground color of PdfBrush provided to fill stencil mask,
        /// with the specified x, y coordinate and width and height.
        /// </summary>
        /// <param name="stencilMask">The stencil mask to draw.</param>
        /// <param name="brush">Color of this brush will be used to fill the stencil mask.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the stencil mask.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the stencil mask.</param>
        /// <param name="width">The width of the stencil mask. A value of zero or less is computed from the stencil mask aspect ratio.</param>
        /// <param name="height">The height of the stencil mask. A value of zero or less is computed from the stencil mask aspect ratio.</param>
        /// <returns>Actual size of the drawn stencil mask.</returns>
        public PdfSize DrawStencilMask(PdfStencilMask stencilMask, PdfBrush brush, double x, double y, double width, double height)
        {
            return this.DrawStencilMask(stencilMask, brush, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws provided stencil mask into mivoza.pdf.graphics.PdfGraphics using foreground color of PdfBrush provided to
        /// fill stencil mask, with the specified x, y coordinate, width, height and rotation.
        /// </summary>
        /// <param name="stencilMask">The stencil mask to draw.</param>
        /// <param name="brush">Color of this brush will be used to fill the stencil mask.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the stencil mask.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the stencil mask.</param>
        /// <param name="width">The width of the stencil mask. A value of zero or less is computed from the stencil mask aspect ratio.</param>
        /// <param name="height">The height of the stencil mask. A value of zero or less is computed from the stencil mask aspect ratio.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that image is not rotated. Positive rotation is clockwise, 
        /// negative rotation is counter clockwise.</param>
        /// <returns>Actual size of the drawn stencil mask.</returns>
        public PdfSize DrawStencilMask(PdfStencilMask stencilMask, PdfBrush brush, double x, double y, double width, double height, double rotation)
        {
            return this.DrawStencilMask(stencilMask, brush, x, y, width, height, rotation, PdfFlipDirection.NoFlip);
        }

        /// <summary>
        /// Draws provided stencil mask into mivoza.pdf.graphics.PdfGraphics using foreground color of PdfBrush
        /// provided to fill stencil mask, with the specified x, y coordinate, width, height, rotation and flip direction.
        /// </summary>
        /// <param name="stencilMask">The stencil mask to draw.</param>
        /// <param name="brush">Color of this brush will be used to fill the stencil mask.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the stencil mask.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the stencil mask.</param>
        /// <param name="width">The width of the stencil mask. A value of zero or less is computed from the stencil mask aspect ratio.</param>
        /// <param name="height">The height of the stencil mask. A value of zero or less is computed from the stencil mask aspect ratio.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that image is not rotated. Positive rotation is clockwise, 
        /// negative rotation is counter clockwise.</param>
        /// <param name="flipDirection">Direction to flip the image.Image is flipped (mirrored) in directions specified before rotation.</param>
        /// <returns>Actual size of the drawn stencil mask.</returns>
        public PdfSize DrawStencilMask(PdfStencilMask stencilMask, PdfBrush brush, double x, double y, double width, double height, double rotation, PdfFlipDirection flipDirection)
        {
            if (stencilMask == null)
            {
                throw new ArgumentNullException("stencilMask", "stencilMask cannot be null");
            }

            // The brush color is the only paint source for the mask, so a brush without a color is
            // rejected.
            if (brush == null || brush.Color == null)
            {
                throw new ArgumentNullException("brush", "brush cannot be null");
            }

            if (width == 0 && height == 0)
            {
                throw new ArgumentOutOfRangeException("Stencil mask width and stencil mask heigt cannot be both zero");
            }

            PdfCosStream formXObjectCosStream = stencilMask.CreateMaskObject() as PdfCosStream;
            string name = this.graphicsContainer.RegisterXObject(formXObjectCosStream);

            // The mask's pixel size is read from its /Width and /Height entries and gives the
            // aspect ratio. The sizing rules are the same as in DrawImage.
            double stencilMaskWidth = formXObjectCosStream.GetKeyValueAsNumber("/Width", 0);
            double stencilMaskHeight = formXObjectCosStream.GetKeyValueAsNumber("/Height", 0);

            PdfSize actualSize = new PdfSize(width, height);
            double aspectRatio = stencilMaskWidth / stencilMaskHeight;

            if (width < 0 && height < 0)
            {
                width = -width;
                height = -height;

                actualSize.Width = width;
                actualSize.Height = height;

                double testHeight = width / aspectRatio;

                if (testHeight > height)
                {
                    width = height * aspectRatio;
                    actualSize.Width = width;
                }
                else
                {
                    height = testHeight;
                    actualSize.Height = height;
                }
            }
            else if (height <= 0)
            {
                height = width / aspectRatio;

                actualSize.Height = height;
            }
            else if (width <= 0)
            {
                width = height * aspectRatio;

                actualSize.Width = width;
            }

            int horizontalFlipConstant = (flipDirection & PdfFlipDirection.VerticalFlip) == PdfFlipDirection.VerticalFlip ? -1 : 1;
            int verticalFlipConstant = (flipDirection & PdfFlipDirection.HorizontalFlip) == PdfFlipDirection.HorizontalFlip ? -1 : 1;

            PdfGraphicsState graphicsState = this.graphicsStates.Peek();
            // The fill color must be written before the mask is painted, because the mask takes
            // the current fill color.
            graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);

            ContentStreamBuilder.DrawXObject(this.contentStream.InternalStream, name, x, y, width, height, rotation, width, height, horizontalFlipConstant, verticalFlipConstant);

            return actualSize;
        }

        /// <summary>
        /// Draws a text string on this PdfGraphics.
        /// </summary>
        /// <param name="s">Text string.</param>
        /// <param name="font">Font.</param>
        /// <param name="brush">Brush.</param>
        /// <param name="x">X coordinate.</param>
        /// <param name="y">Y coordinate.</param>
        public void DrawString(string s, PdfFont font, PdfBrush brush, double x, double y)
        {
            PdfStringAppearanceOptions stringAppearanceOptions = new PdfStringAppearanceOptions(font, null, brush);
            PdfStringLayoutOptions stringLayoutOptions = new PdfStringLayoutOptions();

            stringLayoutOptions.X = x;
            stringLayoutOptions.Y = y;

            this.DrawString(s, stringAppearanceOptions, stringLayoutOptions);
        }

        /// <summary>
        /// Draws a text string on this PdfGraphics.
        /// </summary>
        /// <param name="s">Text string.</param>
        /// <param name="font">Font.</param>
        /// <param name="brush">Brush.</param>
        /// <param name="rectangle">Visual rectangle.</param>
        public void DrawString(string s, PdfFont font, PdfBrush brush, PdfVisualRectangle rectangle)
        {
            if (rectangle == null)
            {
                throw new ArgumentNullException("rectangle");
            }

            PdfStringAppearanceOptions stringAppearanceOptions = new PdfStringAppearanceOptions(font, null, brush);
            PdfStringLayoutOptions stringLayoutOptions = new PdfStringLayoutOptions();

            stringLayoutOptions.X = rectangle.Left;
            stringLayoutOptions.Y = rectangle.Top;
            stringLayoutOptions.Width = rectangle.Width;
            stringLayoutOptions.Height = rectangle.Height;

            this.DrawString(s, stringAppearanceOptions, stringLayoutOptions);
        }

        /// <summary>
        /// Draws a text string on this PdfGraphics.
        /// </summary>
        /// <param name="s">Text string.</param>
        /// <param name="stringAppearanceOptions">The appearance options.</param>
        /// <param name="stringLayoutOptions">The layout options.</param>
        public void DrawString(string s, PdfStringAppearanceOptions stringAppearanceOptions, PdfStringLayoutOptions stringLayoutOptions)
        {
            if (s == null)
            {
                throw new ArgumentNullException("s");
            }

            if (stringAppearanceOptions == null)
            {
                throw new ArgumentNullException("stringAppearanceOptions");
            }

            if (stringLayoutOptions == null)
            {
                throw new ArgumentNullException("stringlayoutOptions");
            }

            // A width of zero or less selects single-line drawing at a point. A positive width
            // selects wrapped layout inside a box.
            if (stringLayoutOptions.Width <= 0)
            {
                this.DrawStringSimple(s, stringAppearanceOptions.Font, stringAppearanceOptions.Pen, stringAppearanceOptions.Brush, stringLayoutOptions.X, stringLayoutOptions.Y, stringLayoutOptions.Rotation, stringLayoutOptions.HorizontalAlign, stringLayoutOptions.VerticalAlign);
            }
            else
            {
                this.DrawStringComplex(s, stringAppearanceOptions, stringLayoutOptions);
            }
        }

        /// <summary>
        /// Draws simple string on PdfGraphics.
        /// </summary>
        /// <param name="s">Text string.</param>
        /// <param name="font">Font.</param>
        /// <param name="pen">Pen to draw text outline, use null to fill text.</param>
        /// <param name="brush">Brush to fill text outline (Pen must be null), use null to draw text outline using Pen.</param>
        /// <param name="x">X coordinate.</param>
        /// <param name="y">Y coordinate.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that text is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        /// <param name="horizontalAlign">The horizontal align.</param>
        /// <param name="verticalAlign">The vertical align.</param>
        private void DrawStringSimple(string s, PdfFont font, PdfPen pen, PdfBrush brush, double x, double y, double rotation, PdfStringHorizontalAlign horizontalAlign, PdfStringVerticalAlign verticalAlign)
        {
            // A null font or an empty string draws nothing and registers no font.
            if (font == null || s == null || s == "")
            {
                return;
            }

            //acquire current font dictionary from page resources
            PdfCosDictionary resourceDictionary = this.graphicsContainer.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
            if (resourceDictionary == null)
            {
                resourceDictionary = new PdfCosDictionary();
                this.graphicsContainer.ContentStreamContainer[PdfNames.Resources] = resourceDictionary;
            }

            PdfCosDictionary fontDictionary = resourceDictionary[PdfNames.Font] as PdfCosDictionary;
            if (fontDictionary == null)
            {
                fontDictionary = new PdfCosDictionary();
                resourceDictionary[PdfNames.Font] = fontDictionary;
            }

            if (pen != null || brush != null)
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, brush, this.graphicsContainer);
            }

            string fontName = this.graphicsContainer.RegisterFont(font);

            if (font is PdfTrueTypeFont)
            {
                var fontComponent = font.CosDictionary["/XFPDF:P"] as PendingFontProgram;
                if (fontComponent != null)
                {
                    ((PdfTrueTypeFont)font).Embedder = fontComponent.SortComponent as TrueTypeFontEmbedder;
                }

                ((PdfTrueTypeFont)font).ClearText(s);
            }

            //acquiring text rendering mode
            int textFillMode = (int)font.TextRenderingMode;
            // -1 means no explicit render mode was set; the mode is chosen from which of pen and
            // brush is present.
            if (textFillMode == -1)
            {
                textFillMode = TextLayoutHelper.TextRenderingMode(pen, brush);
            }

            //converts text to bytes which are written to the page content
            byte[] stringBytes = font.InternalEncodeString(s);

            //calculate offsets for aligning text
            TextLayoutHelper.AlignAnchor(s, font, horizontalAlign, verticalAlign, ref x, ref y, rotation);

            ContentStreamBuilder.DrawText(this.contentStream.InternalStream, stringBytes, fontName, font.Size, textFillMode, x, y, rotation);

            //draw underline and strikethrough
            if (font.Underline || font.Strikethrough)
            {
                double descent = font.GetTextWidth("i");
                double ascent = font.GetTextWidth("m");
                // Same thickness rule as the other text paths: a tenth of the width of "i" when
                // "i" and "m" have equal width, otherwise a third. The pen uses 75% of the result.
                double lineWidth = descent == ascent ? descent / 10 : descent / 3;

                // The decoration takes the brush color. A string drawn with a pen only uses the
                // pen color.
                PdfPen linePen = new PdfPen(brush != null ? brush.Color : pen.Color, lineWidth * 0.75);

                if (font.Underline)
                {
                    double lineX1 = x;
                    double lineY1 = y + lineWidth;

                    double lineX2 = lineX1 + font.GetTextWidth(s);
                    double lineY2 = y + lineWidth;

                    // note: change line coordinates if rotation needs to be applied
                    ContentStreamBuilder.RotatePoint(x, y, lineX1, lineY1, rotation, out lineX1, out lineY1);
                    ContentStreamBuilder.RotatePoint(x, y, lineX2, lineY2, rotation, out lineX2, out lineY2);

                    this.DrawLine(linePen, lineX1, lineY1, lineX2, lineY2);
                }

                if (font.Strikethrough)
                {
                    double lineX1 = x;
                    double lineX2 = lineX1 + font.GetTextWidth(s);

                    double lineY1 = y;
                    double lineY2 = y;

                    // A StrikethroughOffset of zero falls back to half of DisableView, shifted by
                    // one line width.
                    if (font.StrikethroughOffset == 0)
                    {
                        lineY1 = lineY1 - font.Extra / 2 + lineWidth;
                        lineY2 = lineY2 - font.Extra / 2 + lineWidth;
                    }
                    else
                    {
                        lineY1 -= font.StrikethroughOffset;
                        lineY2 -= font.StrikethroughOffset;
                    }

                    // note: change line coordinates if rotation needs to be applied
                    ContentStreamBuilder.RotatePoint(x, y, lineX1, lineY1, rotation, out lineX1, out lineY1);
                    ContentStreamBuilder.RotatePoint(x, y, lineX2, lineY2, rotation, out lineX2, out lineY2);

                    this.DrawLine(linePen, lineX1, lineY1, lineX2, lineY2);
                }
            }
        }

        /// <summary>
        /// Draws complex string on PdfGraphics.
        /// </summary>
        /// <param name="s">Text string to draw.</param>
        /// <param name="stringAppearanceOptions">The appearance options.</param>
        /// <param name="stringLayoutOptions">The layout options.</param>
        private void DrawStringComplex(string s, PdfStringAppearanceOptions stringAppearanceOptions, PdfStringLayoutOptions stringLayoutOptions)
        {
            //acquire current font dictionary from page resources
            PdfCosDictionary resourceDictionary = this.graphicsContainer.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
            if (resourceDictionary == null)
            {
                resourceDictionary = new PdfCosDictionary();
                this.graphicsContainer.ContentStreamContainer[PdfNames.Resources] = resourceDictionary;
            }

            PdfCosDictionary fontDictionary = resourceDictionary[PdfNames.Font] as PdfCosDictionary;
            if (fontDictionary == null)
            {
                fontDictionary = new PdfCosDictionary();
                resourceDictionary[PdfNames.Font] = fontDictionary;
            }

            if ((stringAppearanceOptions.Pen != null && stringAppearanceOptions.Pen.Color != null) || (stringAppearanceOptions.Brush != null && stringAppearanceOptions.Brush.Color != null))
            {
                PdfGraphicsState graphicsState = this.graphicsStates.Peek();

                graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, stringAppearanceOptions.Pen, this.graphicsContainer);
                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, stringAppearanceOptions.Brush, this.graphicsContainer);
            }

            string fontName = this.graphicsContainer.RegisterFont(stringAppearanceOptions.Font);

            if (stringAppearanceOptions.Font is PdfTrueTypeFont)
            {
                var fontComponent = stringAppearanceOptions.Font.CosDictionary["/XFPDF:P"] as PendingFontProgram;
                if(fontComponent != null)
                {
                    ((PdfTrueTypeFont)stringAppearanceOptions.Font).Embedder = fontComponent.SortComponent as TrueTypeFontEmbedder;
                }
 
                ((PdfTrueTypeFont)stringAppearanceOptions.Font).ClearText(s);
            }

            //acquiring text rendering mode
            int textFillMode = (int)stringAppearanceOptions.Font.TextRenderingMode;
            if (textFillMode == -1)
            {
                textFillMode = TextLayoutHelper.TextRenderingMode(stringAppearanceOptions.Pen, stringAppearanceOptions.Brush);
            }

            // Splits the text into lines that fit the layout width. FitLines then trims them
            // and reports the height the lines will occupy.
            List<string> lines = TextLayoutHelper.SplitLines(s, stringAppearanceOptions.Font, stringLayoutOptions);

            double renderedTextHeight = 0;

            //apply options before rendering
            lines = TextLayoutHelper.FitLines(lines, stringAppearanceOptions, stringLayoutOptions, out renderedTextHeight);

            //render lines
            if (lines.Count > 0)
            {
                double realX = stringLayoutOptions.X;
                double realY = stringLayoutOptions.Y;

                // Holds three values per line, in order: start x, baseline y and line width.
                // Decorations are drawn from these values after the text object is closed.
                List<double> underlines = new List<double>();

                double lineX = stringLayoutOptions.X;
                double lineY = stringLayoutOptions.Y;

                // The text object starts at the first baseline, offset from the box top by the
                // rendered height and turned by the rotation.
                TextLayoutHelper.OffsetRotated(ref lineX, ref lineY, 0, renderedTextHeight, stringLayoutOptions.Rotation);

                double prevX = 0;
                double prevY = 0;
                // offsetY tracks each line's absolute baseline for decorations. prevY is the
                // relative move written into the text object.
                double offsetY = renderedTextHeight;

                ContentStreamBuilder.BeginText(this.contentStream.InternalStream, textFillMode, lineX, lineY, stringLayoutOptions.Rotation);

                ContentStreamBuilder.SetTextFont(this.contentStream.InternalStream, fontName, stringAppearanceOptions.Font.Size);

                for (int i = 0; i < lines.Count; i++)
                {
                    bool lineEndsWithBreak = lines[i].EndsWith("\r") || lines[i].EndsWith("\n");
                    string str = lines[i].TrimEnd(new char[] { '\r', '\n', ' ' });

                    //find place where to render text
                    double x = 0;

                    double lineWidth = stringAppearanceOptions.Font.GetTextWidth(str);

                    if (stringLayoutOptions.HorizontalAlign == PdfStringHorizontalAlign.Left)
                    {
                        x = 0;
                    }

                    if (stringLayoutOptions.HorizontalAlign == PdfStringHorizontalAlign.Center)
                    {
                        x = (stringLayoutOptions.Width - lineWidth) / 2;
                    }

                    if (stringLayoutOptions.HorizontalAlign == PdfStringHorizontalAlign.Right)
                    {
                        x = stringLayoutOptions.Width - lineWidth;
                    }

                    // Moves are relative to the previous line, so the previous x is subtracted.
                    // For example, a centered line at 40 after one at 10 moves by 30.
                    ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, x - prevX, prevY);

                    byte[] lineBytes = null;
                    // Justification applies only to lines that wrapped: not to the last line, and
                    // not to lines ending in a break.
                    if (stringLayoutOptions.HorizontalAlign == PdfStringHorizontalAlign.Justified && !lineEndsWithBreak && i != lines.Count - 1)
                    {
                        lineBytes = stringAppearanceOptions.Font.InsertText(str, stringLayoutOptions.Width);
                    }
                    else
                    {
                        lineBytes = stringAppearanceOptions.Font.InternalEncodeString(str);
                    }

                    ContentStreamBuilder.ShowText(this.contentStream.InternalStream, lineBytes);

                    underlines.Add(realX + x);
                    underlines.Add(realY + offsetY);
                    underlines.Add(lineWidth);

                    // The next line is lower by the font line height plus the layout's spacing
                    // adjustment, so the relative y move is negative.
                    prevY = -(stringAppearanceOptions.Font.Height + stringLayoutOptions.LineSpacingAdjustment);
                    prevX = x;
                    offsetY -= prevY;
                }

                ContentStreamBuilder.EndText(this.contentStream.InternalStream);

                if (stringAppearanceOptions.Font.Underline || stringAppearanceOptions.Font.Strikethrough)
                {
                    double descent = stringAppearanceOptions.Font.GetTextWidth("i");
                    double ascent = stringAppearanceOptions.Font.GetTextWidth("m");
                    double lineWidth = descent == ascent ? descent / 10 : descent / 3;

                    // The pen here uses the full computed line width, without the 75% factor used
                    // by the other text paths.
                    PdfPen linePen = new PdfPen(stringAppearanceOptions.Brush != null ? stringAppearanceOptions.Brush.Color : stringAppearanceOptions.Pen.Color, lineWidth);

                    for (int i = 0; i < underlines.Count; i += 3)
                    {
                        if (stringAppearanceOptions.Font.Underline)
                        {
                            double lineX1 = underlines[i];
                            double lineY1 = underlines[i + 1] + lineWidth;

                            double lineX2 = lineX1 + underlines[i + 2];
                            double lineY2 = underlines[i + 1] + lineWidth;

                            // note: change line coordinates if rotation needs to be applied
                            ContentStreamBuilder.RotatePoint(realX, realY, lineX1, lineY1, stringLayoutOptions.Rotation, out lineX1, out lineY1);
                            ContentStreamBuilder.RotatePoint(realX, realY, lineX2, lineY2, stringLayoutOptions.Rotation, out lineX2, out lineY2);

                            this.DrawLine(linePen, lineX1, lineY1, lineX2, lineY2);
                        }

                        if (stringAppearanceOptions.Font.Strikethrough)
                        {
                            double lineX1 = underlines[i];
                            double lineY1 = underlines[i + 1] - stringAppearanceOptions.Font.Extra / 2;

                            double lineX2 = lineX1 + underlines[i + 2];
                            double lineY2 = underlines[i + 1] - stringAppearanceOptions.Font.Extra / 2;

                            // note: change line coordinates if rotation needs to be applied
                            ContentStreamBuilder.RotatePoint(realX, realY, lineX1, lineY1, stringLayoutOptions.Rotation, out lineX1, out lineY1);
                            ContentStreamBuilder.RotatePoint(realX, realY, lineX2, lineY2, stringLayoutOptions.Rotation, out lineX2, out lineY2);

                            this.DrawLine(linePen, lineX1, lineY1, lineX2, lineY2);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Draws a <see cref="PdfFormattedContent">formatted content</see> on <see cref="PdfGraphics">this graphics</see> with the specified x and y coordinates.
        /// </summary>
        /// <param name="formattedContent">Formatted content to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the formatted content.</param>
        public void DrawFormattedContent(PdfFormattedContent formattedContent, double x, double y)
        {
            this.DrawFormattedContent(formattedContent, x, y, 0);
        }

        /// <summary>
        /// Draws a <see cref="PdfFormattedContent">formatted content</see> on <see cref="PdfGraphics">this graphics</see> with the specified x and y coordinates and rotation.
        /// </summary>
        /// <param name="formattedContent">Formatted content to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="rotation">The rotation.</param>
        public void DrawFormattedContent(PdfFormattedContent formattedContent, double x, double y, double rotation)
        {
            this.DrawFormattedContent(formattedContent, x, y, 0, 0, rotation);
        }

        /// <summary>
        /// Draws a <see cref="PdfFormattedContent">formatted content</see> on <see cref="PdfGraphics">this graphics</see> with the specified x and y coordinates and specified width and height.
        /// </summary>
        /// <param name="formattedContent">Formatted content to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="width">The width of the place to draw <see cref="PdfFormattedContent">formatted content</see>.</param>
        /// <param name="height">The height of the place to draw <see cref="PdfFormattedContent">formatted content</see>.</param>
        public void DrawFormattedContent(PdfFormattedContent formattedContent, double x, double y, double width, double height)
        {
            this.DrawFormattedContent(formattedContent, x, y, width, height, 0);
        }

        /// <summary>
        /// Draws a <see cref="PdfFormattedContent">formatted content</see> on <see cref="PdfGraphics">this graphics</see> with the specified x and y coordinates,
        /// specified width and height and rotation.
        /// </summary>
        /// <param name="formattedContent">Formatted content to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="width">The width of the place to draw <see cref="PdfFormattedContent">formatted content</see>.</param>
        /// <param name="height">The height of the place to draw <see cref="PdfFormattedContent">formatted content</see>.</param>
        /// <param name="rotation">The rotation.</param>
        public void DrawFormattedContent(PdfFormattedContent formattedContent, double x, double y, double width, double height, double rotation)
        {
            if (formattedContent == null)
            {
                throw new ArgumentNullException("formattedContent");
            }

            // A width of zero is allowed and is passed unchanged to layout.
            if (width < 0)
            {
                throw new ArgumentOutOfRangeException("width");
            }

            if (height < 0)
            {
                throw new ArgumentOutOfRangeException("height");
            }

            // A height of zero is replaced by a very large value, so every line of the content is
            // rendered.
            if (height == 0)
            {
                height = 9999999;
            }

            this.DrawFormattedContentComplex(formattedContent, x, y, width, height, rotation);
        }

        /// <summary>
        /// Draws formatted content on <see cref="PdfGraphics">this graphics</see> into the specified rectangle.
        /// </summary>
        /// <param name="formattedContent">Formatted content to draw.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the formatted content.</param>
        /// <param name="width">The width of the place to draw <see cref="PdfFormattedContent">formatted content</see>.</param>
        /// <param name="height">The height of the place to draw <see cref="PdfFormattedContent">formatted content</see>.</param>
        /// <param name="rotation">The rotation.</param>
        private void DrawFormattedContentComplex(PdfFormattedContent formattedContent, double x, double y, double width, double height, double rotation)
        {
            // Lays the content out at the given width. The collection holds one entry per line,
            // and its total height is read from ShowTemplate.
            FormattedWordRowCollection paragraphCollection = formattedContent.WordWrap(width);

            double totalTextHeight = paragraphCollection.ShowTemplate;

            // Empty content writes nothing: no save, no transform and no annotations.
            if (totalTextHeight <= 0)
            {
                return;
            }

            double firstLineHeight = paragraphCollection[0].OrderContext;

            //rendering formatted text
            PdfCosDictionary resourceDictionary = this.graphicsContainer.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
            if (resourceDictionary == null)
            {
                resourceDictionary = new PdfCosDictionary();
                this.graphicsContainer.ContentStreamContainer[PdfNames.Resources] = resourceDictionary;
            }

            PdfCosDictionary fontDictionary = resourceDictionary[PdfNames.Font] as PdfCosDictionary;
            if (fontDictionary == null)
            {
                fontDictionary = new PdfCosDictionary();
                resourceDictionary[PdfNames.Font] = fontDictionary;
            }

            // This save is paired with the restore and pop below, the same way SaveGraphicsState
            // and RestoreGraphicsState pair the q and Q they write. The transforms set for
            // this content therefore do not leak to later drawing.
            PdfGraphicsState graphicsState = new PdfGraphicsState(this.CurrentGraphicsState);
            this.graphicsStates.Push(graphicsState);

            ContentStreamBuilder.SaveGraphicsState(this.contentStream.InternalStream);
            //apply position and rotation to graphics state
            PdfMatrix matrix = new PdfMatrix(1, 0, 0, 1, x, y);
            // Translate, then rotate about (x, y), so the content turns around its upper-left
            // corner.
            matrix.Rotate(rotation);

            ContentStreamBuilder.ConcatenateMatrix(this.contentStream.InternalStream, matrix.M11, matrix.M12, matrix.M21, matrix.M22, matrix.TX, matrix.TY);
            
            //move the origin to the baseline of the first line
            ContentStreamBuilder.ConcatenateMatrix(this.contentStream.InternalStream, 1, 0, 0, 1, 0, firstLineHeight);

            // Only the lines that fit in height are rendered. All four passes and the link pass
            // must use this same count.
            int paragraphRenderCount = formattedContent.GetDisplayableRowCount(height);
            // Order matters: backgrounds first, then text, then decorations. Each later pass
            // paints over the earlier ones.
            this.DrawParagraphBackgrounds(paragraphCollection, paragraphRenderCount, width);
            this.DrawTextBlockBackgrounds(paragraphCollection, paragraphRenderCount);
            this.DrawTextBlocks(paragraphCollection, paragraphRenderCount, formattedContent.WordWrapWidth);
            this.DrawTextDecorations(paragraphCollection, paragraphRenderCount);
            ContentStreamBuilder.RestoreGraphicsState(this.contentStream.InternalStream);

            this.graphicsStates.Pop();

            //add the links after the content is drawn
            this.AddLinkAnnotations(paragraphCollection, x, y + firstLineHeight, paragraphRenderCount, formattedContent.WordWrapWidth);
        }

        /// <summary>
        /// Paints paragraph background rectangles. It walks the paragraphs with the same vertical
        /// advance rules as DrawTextBlockBackgrounds, DrawTextDecorations and AddLinkAnnotations.
        /// If the spacing logic changes in one of these walks, it must change in all of them, or
        /// backgrounds, text, decorations and links will drift apart.
        /// </summary>
        private void DrawParagraphBackgrounds(FormattedWordRowCollection paragraphCollection, int paragraphRenderCount, double width)
        {
            // previousOffsetY marks where the last finished paragraph ended. Each background
            // therefore spans from there down to the current paragraph end, including spacing
            // before and after.
            double previousOffsetY = 0;
            double offsetY = 0;
            double topOffsetY = 0;

            for (int paragraphIndex = 0; paragraphIndex < paragraphRenderCount; paragraphIndex++)
            {
                if (paragraphCollection[paragraphIndex].IsFirstRowInParagraph)
                {
                    offsetY += paragraphCollection[paragraphIndex].GenerateTemplate.SpacingBefore;
                    // Only the first paragraph adds its own line height to the top of the
                    // background, so the band also covers the first line above the baseline
                    // origin.
                    topOffsetY = paragraphIndex == 0 ? paragraphCollection[paragraphIndex].ListAspect : 0;
                }

                // This is the last line of a paragraph. Add its spacing after and, if the
                // paragraph has a background color, fill one rectangle for the whole paragraph.
                if (paragraphCollection[paragraphIndex].DeployLine)
                {
                    offsetY += paragraphCollection[paragraphIndex].GenerateTemplate.SpacingAfter;

                    if (paragraphCollection[paragraphIndex].GenerateTemplate.BackgroundColor != null && paragraphCollection[paragraphIndex].GenerateTemplate.BackgroundColor.Color != null)
                    {
                        PdfGraphicsState graphicsState = this.graphicsStates.Peek();
                        graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, paragraphCollection[paragraphIndex].GenerateTemplate.BackgroundColor, this.graphicsContainer);

                        // The height is negative, so the rectangle extends from the current offset
                        // back up to the previous paragraph end.
                        ContentStreamBuilder.AddRotatedRectangle(this.contentStream.InternalStream, 0, offsetY - paragraphCollection[paragraphIndex].GenerateTemplate.BackgroundBaselineOffset, width, -(offsetY - previousOffsetY + topOffsetY), 0);
                        ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                    }

                    previousOffsetY = offsetY;
                }

                // A paragraph's last line always advances by its plain line height. Only inner
                // lines use the paragraph's line-spacing mode.
                if (paragraphCollection[paragraphIndex].DeployLine)
                {
                    offsetY += paragraphCollection[paragraphIndex].ListAspect;
                }
                else
                {
                    // Any spacing mode not listed here adds nothing, so the next line stays on the
                    // same offset.
                    switch (paragraphCollection[paragraphIndex].GenerateTemplate.LineSpacingMode)
                    {
                        case PdfFormattedParagraphLineSpacing.Single:
                            offsetY += paragraphCollection[paragraphIndex].ListAspect;
                            break;
                        case PdfFormattedParagraphLineSpacing.Exact:
                            offsetY += paragraphCollection[paragraphIndex].GenerateTemplate.LineSpacing;
                            break;
                        case PdfFormattedParagraphLineSpacing.Multiple:
                            offsetY += paragraphCollection[paragraphIndex].ListAspect * paragraphCollection[paragraphIndex].GenerateTemplate.LineSpacing;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Paints background rectangles behind individual text blocks and their superscript and
        /// subscript runs. It repeats the horizontal and vertical walk of DrawTextBlocks without
        /// writing any text.
        /// </summary>
        private void DrawTextBlockBackgrounds(FormattedWordRowCollection paragraphCollection, int paragraphRenderCount)
        {
            PdfFormattedTextBlock txt = null;
            PdfFormattedBlockCollection blocks = null;
            double prevX = 0;
            double prevY = 0;
            int j = 0;

            for (int i = 0; i < paragraphRenderCount; i++)
            {
                blocks = paragraphCollection[i].CleanWindow;
                prevX = paragraphCollection[i].ToggleImage;

                if (paragraphCollection[i].IsFirstRowInParagraph)
                {
                    prevY += paragraphCollection[i].GenerateTemplate.SpacingBefore;
                }

                j = 0;
                for (; j < blocks.Count; j++)
                {
                    txt = (PdfFormattedTextBlock)blocks[j];

                    // Justified lines use the stretched block width, except on the last line of a
                    // paragraph and where CloseDialog is set. This choice must match
                    // DrawTextBlocks, or backgrounds will not line up with the glyphs.
                    double txtWidth = paragraphCollection[i].GenerateTemplate.HorizontalAlign == PdfStringHorizontalAlign.Justified && !paragraphCollection[i].DeployLine && !paragraphCollection[i].CloseDialog ? txt.JustifiedWidth : txt.Width;
                    double txtBaseHeight = Math.Max(txt.SuperscriptWidth, txt.SubscriptWidth);

                    // The larger of the two script widths is removed from the block width. That
                    // space is added back after the scripts, so the scripts sit inside the block's
                    // total width.
                    txtWidth -= txtBaseHeight;

                    if (txt.BackgroundColor != null && txt.BackgroundColor.Color != null)
                    {
                        PdfGraphicsState graphicsState = this.graphicsStates.Peek();
                        graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, txt.BackgroundColor, this.graphicsContainer);

                        ContentStreamBuilder.AddRotatedRectangle(this.contentStream.InternalStream, prevX, prevY - txt.BackgroundBaselineOffset, txtWidth, -paragraphCollection[i].ListAspect, 0);
                        ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                    }

                    // Scripts start where the base text ends.
                    prevX += txtWidth;

                    for (int k = 0; k < 2; k++)
                    {
                        double txtBaseOffsetY = 0;
                        List<PdfFormattedTextBlock> scr = null;

                        if (k == 0)
                        {
                            scr = txt.Superscript;
                            txtBaseOffsetY = txt.SuperscriptOffset;
                        }
                        else
                        {
                            scr = txt.Subscript;
                            txtBaseOffsetY = txt.SubscriptOffset;
                        }

                        // Superscripts and subscripts both start at the same x, so their runs
                        // overlap horizontally rather than following each other.
                        double scrX = prevX;
                        //render superscript and subscript layout
                        for (int l = 0; l < scr.Count; l++)
                        {
                            PdfFormattedTextBlock scrItem = scr[l];
                            double scrWidth = scrItem.Width;

                            if (scrItem.BackgroundColor != null && scrItem.BackgroundColor.Color != null)
                            {
                                PdfGraphicsState graphicsState = this.graphicsStates.Peek();
                                graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, scrItem.BackgroundColor, this.graphicsContainer);

                                ContentStreamBuilder.AddRotatedRectangle(this.contentStream.InternalStream, scrX, -txtBaseOffsetY + prevY, scrWidth, -scrItem.CloseDialog, 0);
                                ContentStreamBuilder.FillPath(this.contentStream.InternalStream);
                            }

                            scrX += scrWidth;
                        }
                    }

                    // Skip past the space that was reserved for the wider script run.
                    prevX = prevX + txtBaseHeight;
                }

                if (paragraphCollection[i].DeployLine)
                {
                    prevY += paragraphCollection[i].ListAspect;
                }
                else
                {
                    switch (paragraphCollection[i].GenerateTemplate.LineSpacingMode)
                    {
                        case PdfFormattedParagraphLineSpacing.Single:
                            prevY += paragraphCollection[i].ListAspect;
                            break;
                        case PdfFormattedParagraphLineSpacing.Exact:
                            prevY += paragraphCollection[i].GenerateTemplate.LineSpacing;
                            break;
                        case PdfFormattedParagraphLineSpacing.Multiple:
                            prevY += paragraphCollection[i].ListAspect * paragraphCollection[i].GenerateTemplate.LineSpacing;
                            break;
                    }
                }

                if (paragraphCollection[i].DeployLine)
                {
                    prevY += paragraphCollection[i].GenerateTemplate.SpacingAfter;
                }
            }
        }

        /// <summary>
        /// Writes all paragraph text inside one text object, moving the text position relatively
        /// from block to block. contentWidth is the layout width and is used to right-align tab
        /// blocks.
        /// </summary>
        private void DrawTextBlocks(FormattedWordRowCollection paragraphCollection, int paragraphRenderCount, double contentWidth)
        {
            PdfFormattedTextBlock txt = null;
            string text = "";
            PdfFormattedBlockCollection blocks = null;
            double prevX = 0;
            int j = 0;
            int txtRenderMode = 2;

            // Opens the text object at the origin with render mode 2 and no rotation. Each block
            // then sets its own render mode below.
            ContentStreamBuilder.BeginText(this.contentStream.InternalStream, 2, 0, 0, 0);

            for (int i = 0; i < paragraphRenderCount; i++)
            {
                if (paragraphCollection[i].IsFirstRowInParagraph)
                {
                    // Text moves down the page, so spacing before a paragraph is a negative y
                    // offset.
                    ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, 0, -paragraphCollection[i].GenerateTemplate.SpacingBefore);
                }

                //render paragraph
                blocks = paragraphCollection[i].CleanWindow;

                prevX = paragraphCollection[i].ToggleImage;

                // A zero indent writes no move operator.
                if (prevX != 0)
                {
                    ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, prevX, 0);
                }

                j = 0;
                for (; j < blocks.Count; j++)
                {
                    txt = (PdfFormattedTextBlock)blocks[j];
                    text = txt.Text;

                    // Trailing spaces are trimmed only on the last block of a line. This keeps the
                    // written glyphs within the measured line width.
                    if (j == blocks.Count - 1)
                    {
                        text = text.TrimEnd(' ');
                    }

                    if (txt.TextColor != null && txt.TextColor.Color != null)
                    {
                        PdfGraphicsState graphicsState = this.graphicsStates.Peek();
                        graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, txt.TextColor, this.graphicsContainer);
                    }

                    txtRenderMode = (int)txt.Font.TextRenderingMode;
                    // A font render mode of -1 means the mode is derived from the text color
                    // alone, with no pen.
                    if (txtRenderMode == -1)
                    {
                        txtRenderMode = TextLayoutHelper.TextRenderingMode(null, txt.TextColor);
                    }

                    ContentStreamBuilder.SetTextRendering(this.contentStream.InternalStream, txtRenderMode);
                    //in case this font was not used earlier
                    string fontName = this.graphicsContainer.RegisterFont(txt.Font);

                    // For TrueType fonts, the exact text is passed to DisableReference before it
                    // is encoded below. Keep this order when the two calls are changed.
                    if (txt.Font is PdfTrueTypeFont)
                    {
                        var fontComponent = txt.Font.CosDictionary["/XFPDF:P"] as PendingFontProgram;
                        if(fontComponent != null)
                        {
                            ((PdfTrueTypeFont)txt.Font).Embedder = fontComponent.SortComponent as TrueTypeFontEmbedder;
                        }

                        ((PdfTrueTypeFont)txt.Font).ClearText(text);
                    }

                    ContentStreamBuilder.SetTextFont(this.contentStream.InternalStream, fontName, txt.Font.Size);

                    byte[] txtBytes = null;
                    double txtWidth = 0;
                    double baseHeightDiff = Math.Max(txt.SubscriptWidth, txt.SuperscriptWidth);

                    if (paragraphCollection[i].GenerateTemplate.HorizontalAlign == PdfStringHorizontalAlign.Justified && !paragraphCollection[i].DeployLine && !paragraphCollection[i].CloseDialog)
                    {
                        txtWidth = txt.JustifiedWidth;
                        txtBytes = txt.Font.InsertText(text, txtWidth);
                    }
                    else
                    {
                        txtWidth = txt.Width;
                        txtBytes = txt.Font.InternalEncodeString(text);
                    }

                    // The text width now excludes the script area. The scripts are drawn after the
                    // text and then skipped with baseHeightDiff, so the position advances by the
                    // block's full width.
                    txtWidth -= baseHeightDiff;

                    TabTextBlock tabTxt = txt as TabTextBlock;
                    if (tabTxt != null)
                    {
                        // A tab block is pushed right so that it ends at contentWidth. gap is the
                        // empty space between the current x and the block's start.
                        double gap = contentWidth - prevX - txtWidth;

                        if (tabTxt.UnregisterDevice != 0)
                        {
                            // The leader character is measured once. The gap is then filled with
                            // as many whole copies as fit.
                            double gapWidth = txt.Font.GetTextWidth(tabTxt.UnregisterDevice.ToString());

                            int reps = (int)(gap / gapWidth);

                            if (reps > 0)
                            {
                                //fill the gap with the leader character
                                ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, gap - reps * gapWidth, 0);
                                string push = "".PadLeft(reps, tabTxt.UnregisterDevice);
                                byte[] pushBytes = tabTxt.Font.InternalEncodeString(push);
                                ContentStreamBuilder.ShowText(this.contentStream.InternalStream, pushBytes);

                                gap = reps * gapWidth;
                            }
                        }

                        ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, gap, 0);

                        // After a tab, x is known exactly: it is contentWidth less the block
                        // width.
                        prevX = contentWidth - txtWidth;
                    }

                    ContentStreamBuilder.ShowText(this.contentStream.InternalStream, txtBytes);

                    ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, txtWidth, 0);

                    // DrawScripts returns the text position to where it was before it was called,
                    // so the next move here stays relative to the end of the base text.
                    this.DrawScripts(txt);

                    ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, baseHeightDiff, 0);
                    prevX = prevX + txtWidth + baseHeightDiff;
                }

                //calculate delta of current and new position of render point at line
                if (i < paragraphCollection.Count - 1)
                {
                    if (paragraphCollection[i].DeployLine)
                    {
                        ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, 0, -paragraphCollection[i].GenerateTemplate.SpacingAfter);

                        // At the end of a paragraph, move back by the distance travelled on this
                        // line and down by the next line's height. The spacing after was already
                        // applied by the previous move.
                        ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, -prevX, -paragraphCollection[i + 1].ListAspect);
                    }
                    else
                    {
                        // Inner lines use the next line's spacing mode, because that line's height
                        // decides how far down it sits.
                        switch (paragraphCollection[i + 1].GenerateTemplate.LineSpacingMode)
                        {
                            case PdfFormattedParagraphLineSpacing.Single:
                                ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, -prevX, -paragraphCollection[i + 1].ListAspect);
                                break;
                            case PdfFormattedParagraphLineSpacing.Exact:
                                ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, -prevX, -paragraphCollection[i + 1].GenerateTemplate.LineSpacing);
                                break;
                            case PdfFormattedParagraphLineSpacing.Multiple:
                                ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, -prevX, -paragraphCollection[i + 1].ListAspect * paragraphCollection[i + 1].GenerateTemplate.LineSpacing);
                                break;
                        }
                    }
                }
            }

            ContentStreamBuilder.EndText(this.contentStream.InternalStream);
        }

        /// <summary>
        /// Writes the superscript run and then the subscript run of one block. Each run is wrapped
        /// in a move to its baseline and an exact move back, so the caller's text position is
        /// unchanged afterwards.
        /// </summary>
        private void DrawScripts(PdfFormattedTextBlock paragraph)
        {
            PdfFormattedTextBlock txtItem = null;
            int txtRenderMode = 0;
            double prevX = 0;
            double prevY = 0;
            for (int k = 0; k < 2; k++)
            {
                List<PdfFormattedTextBlock> scr = null;

                if (k == 0)
                {
                    scr = paragraph.Superscript;
                    prevY = paragraph.SuperscriptOffset;
                }
                else
                {
                    scr = paragraph.Subscript;
                    prevY = paragraph.SubscriptOffset;
                }

                // Both runs start at the block's script x, because prevX is reset to zero for each
                // pass.
                prevX = 0;
                ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, prevX, prevY);
                //render superscript and subscript layout
                for (int l = 0; l < scr.Count; l++)
                {
                    txtItem = (PdfFormattedTextBlock)scr[l];

                    if (txtItem.TextColor != null && txtItem.TextColor.Color != null)
                    {
                        PdfGraphicsState graphicsState = this.graphicsStates.Peek();
                        graphicsState.ApplyBrush((Stream)this.contentStream.InternalStream, txtItem.TextColor, this.graphicsContainer);
                    }

                    txtRenderMode = (int)txtItem.Font.TextRenderingMode;
                    if (txtRenderMode == -1)
                    {
                        txtRenderMode = TextLayoutHelper.TextRenderingMode(null, txtItem.TextColor);
                    }

                    ContentStreamBuilder.SetTextRendering(this.contentStream.InternalStream, txtRenderMode);
                    string fontName = this.graphicsContainer.RegisterFont(txtItem.Font);

                    if (txtItem.Font is PdfTrueTypeFont)
                    {
                        var fontComponent = txtItem.Font.CosDictionary["/XFPDF:P"] as PendingFontProgram;
                        if (fontComponent != null)
                        {
                            ((PdfTrueTypeFont)txtItem.Font).Embedder = fontComponent.SortComponent as TrueTypeFontEmbedder;
                        }

                        ((PdfTrueTypeFont)txtItem.Font).ClearText(txtItem.Text);
                    }

                    ContentStreamBuilder.SetTextFont(this.contentStream.InternalStream, fontName, txtItem.Font.Size);

                    byte[] txtBytes = null;
                    double txtWidth = 0;
                    double baseHeightDiff = Math.Max(txtItem.SubscriptWidth, txtItem.SuperscriptWidth);

                    txtWidth = txtItem.Width;
                    txtBytes = txtItem.Font.InternalEncodeString(txtItem.Text);

                    txtWidth -= baseHeightDiff;

                    ContentStreamBuilder.ShowText(this.contentStream.InternalStream, txtBytes);

                    ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, txtWidth, 0);
                    prevX = prevX + txtWidth + baseHeightDiff;
                }

                // Undo the horizontal travel and the baseline shift of this run.
                ContentStreamBuilder.MoveTextPosition(this.contentStream.InternalStream, -prevX, -prevY);
            }
        }

        /// <summary>
        /// Strokes underline and strikethrough segments for blocks and scripts. It uses the same
        /// walk as the background pass, in unrotated content coordinates.
        /// </summary>
        private void DrawTextDecorations(FormattedWordRowCollection paragraphCollection, int paragraphRenderCount)
        {
            PdfFormattedTextBlock txt = null;
            PdfFormattedBlockCollection blocks = null;
            double prevX = 0;
            double prevY = 0;
            int j = 0;

            for (int i = 0; i < paragraphRenderCount; i++)
            {
                blocks = paragraphCollection[i].CleanWindow;
                prevX = paragraphCollection[i].ToggleImage;

                if (paragraphCollection[i].IsFirstRowInParagraph)
                {
                    prevY += paragraphCollection[i].GenerateTemplate.SpacingBefore;
                }

                j = 0;
                for (; j < blocks.Count; j++)
                {
                    txt = (PdfFormattedTextBlock)blocks[j];

                    double txtWidth = paragraphCollection[i].GenerateTemplate.HorizontalAlign == PdfStringHorizontalAlign.Justified && !paragraphCollection[i].DeployLine && !paragraphCollection[i].CloseDialog ? txt.JustifiedWidth : txt.Width;
                    double txtBaseHeight = Math.Max(txt.SuperscriptWidth, txt.SubscriptWidth);

                    txtWidth -= txtBaseHeight;

                    // Decorations are drawn only for blocks with a text color, because the
                    // decoration pen takes that color.
                    if (txt.TextColor != null && txt.TextColor.Color != null)
                    {
                        if (txt.Font.Underline || txt.Font.Strikethrough)
                        {
                            double descent = txt.Font.GetTextWidth("i");
                            double ascent = txt.Font.GetTextWidth("m");
                            // Line thickness comes from glyph widths. When "i" and "m" have equal
                            // width, it is a tenth of that width; otherwise it is a third of the
                            // width of "i". For example, widths of 6 and 6 give 0.6, while widths
                            // of 3 and 9 give 1. The pen then uses 75% of this value.
                            double lineWidth = descent == ascent ? descent / 10 : descent / 3;

                            PdfPen pen = new PdfPen(txt.TextColor.Color, lineWidth * 0.75);

                            PdfGraphicsState graphicsState = this.graphicsStates.Peek();
                            graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, graphicsContainer);

                            if (txt.Font.Underline)
                            {
                                // The underline sits one and a half line widths below the
                                // baseline, because y grows downward in this walk.
                                ContentStreamBuilder.MoveTo(this.contentStream.InternalStream, prevX, (prevY + lineWidth * 1.5));
                                ContentStreamBuilder.LineTo(this.contentStream.InternalStream, prevX + txtWidth, prevY + lineWidth * 1.5);
                            }

                            if (txt.Font.Strikethrough)
                            {
                                // A StrikethroughOffset of zero means "not set": the line is then
                                // drawn half of DisableView above the baseline.
                                double heightFix = txt.Font.StrikethroughOffset == 0 ? txt.Font.Extra / 2 : txt.Font.StrikethroughOffset;
                                ContentStreamBuilder.MoveTo(this.contentStream.InternalStream, prevX, prevY - heightFix);
                                ContentStreamBuilder.LineTo(this.contentStream.InternalStream, prevX + txtWidth, prevY - heightFix);
                            }

                            ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                        }
                    }

                    prevX += txtWidth;

                    for (int k = 0; k < 2; k++)
                    {
                        double txtBaseOffsetY = 0;
                        List<PdfFormattedTextBlock> scr = null;

                        if (k == 0)
                        {
                            scr = txt.Superscript;
                            txtBaseOffsetY = txt.SuperscriptOffset;
                        }
                        else
                        {
                            scr = txt.Subscript;
                            txtBaseOffsetY = txt.SubscriptOffset;
                        }

                        double scrX = prevX;

                        //render superscript and subscript layout
                        for (int l = 0; l < scr.Count; l++)
                        {
                            PdfFormattedTextBlock scrItem = scr[l];

                            double scrWidth = scrItem.Width;

                            if (scrItem.TextColor != null && scrItem.TextColor.Color != null)
                            {
                                if (scrItem.Font.Underline || scrItem.Font.Strikethrough)
                                {
                                    double descent = scrItem.Font.GetTextWidth("i");
                                    double ascent = scrItem.Font.GetTextWidth("m");
                                    double lineWidth = descent == ascent ? descent / 10 : descent / 3;

                                    PdfPen pen = new PdfPen(scrItem.TextColor.Color, lineWidth * 0.75);

                                    PdfGraphicsState graphicsState = this.graphicsStates.Peek();
                                    graphicsState.ApplyPen((Stream)this.contentStream.InternalStream, pen, graphicsContainer);

                                    if (scrItem.Font.Underline)
                                    {
                                        ContentStreamBuilder.MoveTo(this.contentStream.InternalStream, scrX, (-txtBaseOffsetY + prevY + lineWidth * 1.5));
                                        ContentStreamBuilder.LineTo(this.contentStream.InternalStream, scrX + scrWidth, -txtBaseOffsetY + prevY + lineWidth * 1.5);
                                    }

                                    if (scrItem.Font.Strikethrough)
                                    {
                                        ContentStreamBuilder.MoveTo(this.contentStream.InternalStream, scrX, (-txtBaseOffsetY + prevY - scrItem.Font.Extra / 2));
                                        ContentStreamBuilder.LineTo(this.contentStream.InternalStream, scrX + scrWidth, -txtBaseOffsetY + prevY - scrItem.Font.Extra / 2);
                                    }

                                    ContentStreamBuilder.StrokePath(this.contentStream.InternalStream);
                                }
                            }

                            scrX += scrWidth;
                        }
                    }

                    prevX = prevX + txtBaseHeight;
                }

                if (paragraphCollection[i].DeployLine)
                {
                    prevY += paragraphCollection[i].ListAspect;
                }
                else
                {
                    switch (paragraphCollection[i].GenerateTemplate.LineSpacingMode)
                    {
                        case PdfFormattedParagraphLineSpacing.Single:
                            prevY += paragraphCollection[i].ListAspect;
                            break;
                        case PdfFormattedParagraphLineSpacing.Exact:
                            prevY += paragraphCollection[i].GenerateTemplate.LineSpacing;
                            break;
                        case PdfFormattedParagraphLineSpacing.Multiple:
                            prevY += paragraphCollection[i].ListAspect * paragraphCollection[i].GenerateTemplate.LineSpacing;
                            break;
                    }
                }

                if (paragraphCollection[i].DeployLine)
                {
                    prevY += paragraphCollection[i].GenerateTemplate.SpacingAfter;
                }
            }
        }
        
        /// <summary>
        /// Adds a link annotation for every block and script that has an action. x and y are the
        /// page position of the first baseline. The rotation passed to DrawFormattedContent is not
        /// applied to these rectangles.
        /// </summary>
        private void AddLinkAnnotations(FormattedWordRowCollection paragraphCollection, double x, double y, int paragraphRenderCount, double contentWidth)
        {
            PdfFormattedTextBlock txt = null;
            PdfFormattedBlockCollection blocks = null;
            double prevX = 0;
            double prevY = 0;
            int j = 0;

            for (int i = 0; i < paragraphRenderCount; i++)
            {
                blocks = paragraphCollection[i].CleanWindow;
                prevX = paragraphCollection[i].ToggleImage;

                if (paragraphCollection[i].IsFirstRowInParagraph)
                {
                    prevY += paragraphCollection[i].GenerateTemplate.SpacingBefore;
                }

                j = 0;
                for (; j < blocks.Count; j++)
                {
                    txt = (PdfFormattedTextBlock)blocks[j];

                    double txtWidth = paragraphCollection[i].GenerateTemplate.HorizontalAlign == PdfStringHorizontalAlign.Justified && !paragraphCollection[i].DeployLine && !paragraphCollection[i].CloseDialog ? txt.JustifiedWidth : txt.Width;
                    double txtBaseHeight = Math.Max(txt.SuperscriptWidth, txt.SubscriptWidth);

                    txtWidth -= txtBaseHeight;

                    if (txt.Action != null)
                    {
                        TabTextBlock tabTxt = txt as TabTextBlock;
                        if (tabTxt != null)
                        {
                            // A tab link spans from the current x to the right edge of the
                            // content, including any leader characters.
                            txtWidth = contentWidth - prevX;
                        }

                        // Only pages hold annotations. On any other container, links are not
                        // added.
                        if (this.graphicsContainer is PdfPage)
                        {
                            PdfPage page = (PdfPage)this.graphicsContainer;

                            //add link annotation to page
                            PdfLinkAnnotation ann = new PdfLinkAnnotation();
                            page.Annotations.Add(ann);

                            ann.BorderWidth = 0;
                            ann.BorderColor = null;
                            ann.Action = txt.Action;
                            ann.HighlightStyle = PdfLinkAnnotationHighlightStyle.None;

                            // The rectangle runs from one line height above the baseline down to
                            // the baseline.
                            ann.VisualRectangle = new PdfVisualRectangle(x + prevX, y + prevY - paragraphCollection[i].ListAspect, txtWidth, paragraphCollection[i].ListAspect);
                        }
                    }

                    prevX += txtWidth;

                    for (int k = 0; k < 2; k++)
                    {
                        double txtBaseOffsetY = 0;
                        List<PdfFormattedTextBlock> scr = null;

                        if (k == 0)
                        {
                            scr = txt.Superscript;
                            txtBaseOffsetY = txt.SuperscriptOffset;
                        }
                        else
                        {
                            scr = txt.Subscript;
                            txtBaseOffsetY = txt.SubscriptOffset;
                        }

                        double scrX = prevX;
                        //add links of superscript and subscript
                        for (int l = 0; l < scr.Count; l++)
                        {
                            PdfFormattedTextBlock scrItem = scr[l];

                            double scrWidth = scrItem.Width;

                            if (scrItem.Action != null)
                            {
                                if (this.graphicsContainer is PdfPage)
                                {
                                    PdfPage page = (PdfPage)this.graphicsContainer;

                                    //add link annotation to page
                                    PdfLinkAnnotation ann = new PdfLinkAnnotation();
                                    page.Annotations.Add(ann);

                                    ann.BorderWidth = 0;
                                    ann.BorderColor = null;
                                    ann.Action = scrItem.Action;
                                    ann.HighlightStyle = PdfLinkAnnotationHighlightStyle.None;

                                    //calculate links visual rectangle and account for super/sub script height
                                    ann.VisualRectangle = new PdfVisualRectangle(x + scrX, -txtBaseOffsetY + y + prevY - scrItem.CloseDialog, scrWidth, scrItem.CloseDialog);
                                }
                            }

                            scrX += scrWidth;
                        }
                    }

                    prevX = prevX + txtBaseHeight;
                }

                if (paragraphCollection[i].DeployLine)
                {
                    prevY += paragraphCollection[i].ListAspect;
                }
                else
                {
                    switch (paragraphCollection[i].GenerateTemplate.LineSpacingMode)
                    {
                        case PdfFormattedParagraphLineSpacing.Single:
                            prevY += paragraphCollection[i].ListAspect;
                            break;
                        case PdfFormattedParagraphLineSpacing.Exact:
                            prevY += paragraphCollection[i].GenerateTemplate.LineSpacing;
                            break;
                        case PdfFormattedParagraphLineSpacing.Multiple:
                            prevY += paragraphCollection[i].ListAspect * paragraphCollection[i].GenerateTemplate.LineSpacing;
                            break;
                    }
                }

                if (paragraphCollection[i].DeployLine)
                {
                    prevY += paragraphCollection[i].GenerateTemplate.SpacingAfter;
                }
            }
        }

        /// <summary>
        /// Draws a shading object on this PdfGraphics.
        /// </summary>
        /// <param name="shading">The shading object.</param>
        public void DrawShading(PdfShading shading)
        {
            if (shading == null)
            {
                throw new ArgumentNullException("shading", "shading cannot be null.");
            }

            // The shading is registered as a container resource, and its name is used to paint it
            // over the current clip.
            string name = this.graphicsContainer.RegisterShading(shading);

            ContentStreamBuilder.PaintShading(this.contentStream.InternalStream, name);
        }

        /// <summary>
        /// Sets clip area of this PdfGraphics using underlying path.
        /// </summary>
        /// <param name="path">The path, which outlines the clip area.</param>
        public void SetClip(PdfPath path)
        {
            this.SetClip(path, PdfFillMode.NonZeroWinding);
        }

        /// <summary>
        /// Sets clip area of this PdfGraphics using underlying path.
        /// </summary>
        /// <param name="path">The path, which outlines the clip area.</param>
        /// <param name="fillMode">The fill mode.</param>
        public void SetClip(PdfPath path, PdfFillMode fillMode)
        {
            if (path == null)
            {
                throw new ArgumentNullException("path", "path cannot be null.");
            }

            path.Operators.WriteTo(this.contentStream.InternalStream);
            if (fillMode == PdfFillMode.NonZeroWinding)
            {
                // Non-zero winding and even-odd each have their own clip operator. Nothing is
                // painted, so pen and brush are not used.
                ContentStreamBuilder.ClipNonzero(this.contentStream.InternalStream);
            }
            else
            {
                ContentStreamBuilder.ClipEvenOdd(this.contentStream.InternalStream);
            }
        }

        /// <summary>
        /// Saves state of this PdfGraphics.
        /// </summary>
        public void SaveGraphicsState()
        {
            // The new state copies the current one, so the cached values stay valid until the
            // matching restore.
            PdfGraphicsState graphicsState = new PdfGraphicsState(this.CurrentGraphicsState);
            this.graphicsStates.Push(graphicsState);
            ContentStreamBuilder.SaveGraphicsState(this.contentStream.InternalStream);
        }

        /// <summary>
        /// Restores state of this PdfGraphics.
        /// </summary>
        public void RestoreGraphicsState()
        {
            // The base state is never popped, so CurrentGraphicsState and the draw methods always
            // have a state to peek.
            if (this.graphicsStates.Count == 1)
            {
                throw new System.InvalidOperationException("Invalid graphics state restore.");
            }

            ContentStreamBuilder.RestoreGraphicsState(this.contentStream.InternalStream);
            this.graphicsStates.Pop();
        }

        /// <summary>
        /// Compresses the content of this PdfGraphics.
        /// </summary>
        public void CompressAndClose()
        {
            // The filter entry and the compressed data are set together, so the dictionary matches
            // the stream contents.
            this.contentStream[PdfNames.Filter] = PdfNames.FlateDecode;
            this.contentStream.InternalStream = StreamFilters.FlateEncode(this.contentStream.InternalStream);
        }

        /// <summary>
        /// Sets <see cref="PdfExtendedGraphicState">extended graphic state</see> on this graphics.
        /// </summary>
        /// <param name="extendedGraphicState">The <see cref="PdfExtendedGraphicState">extended graphic state</see> to set.</param>
        public void SetExtendedGraphicState(PdfExtendedGraphicState extendedGraphicState)
        {
            // The state dictionary is registered in the container resources, and only its name is
            // written to the content.
            string extendedGraphicStateName = this.graphicsContainer.RegisterExtGState(extendedGraphicState);

            ContentStreamBuilder.SetGraphicsState(this.contentStream.InternalStream, extendedGraphicStateName);
        }

        /// <summary>
        /// Multiplies current transformation matrix by specified one.
        /// </summary>
        /// <param name="m11">Required. Matrix element m11.</param>
        /// <param name="m12">Required. Matrix element m12.</param>
        /// <param name="m21">Required. Matrix element m21.</param>
        /// <param name="m22">Required. Matrix element m22.</param>
        /// <param name="tx">Required. Matrix element tx.</param>
        /// <param name="ty">Required. Matrix element ty.</param>
        public void MultiplyTransform(double m11, double m12, double m21, double m22, double tx, double ty)
        {
            ContentStreamBuilder.ConcatenateMatrix(this.contentStream.InternalStream, m11, m12, m21, m22, tx, ty);
        }

        /// <summary>
        /// Translates current transformation matrix.
        /// </summary>
        /// <param name="tx">Required. Matrix element tx.</param>
        /// <param name="ty">Required. Matrix element ty.</param>
        public void TranslateTransform(double tx, double ty)
        {
            this.MultiplyTransform(1, 0, 0, 1, tx, ty);
        }

        /// <summary>
        /// Scales current transformation matrix.
        /// </summary>
        /// <param name="sx">Required. Specifies amount to scale transformation matrix in the horizontal direction.</param>
        /// <param name="sy">Required. Specifies amount to scale transformation matrix in the vertical direction.</param>
        public void ScaleTransform(double sx, double sy)
        {
            this.MultiplyTransform(sx, 0, 0, sy, 0, 0);
        }

        /// <summary>
        /// Rotates current transformation matrix.
        /// </summary>
        /// <param name="rotate">Required. Specifies how much to rotate transformation matrix around focal point. Positive rotation is clockwise,
        /// negative rotation is counter clockwise.</param>
        public void RotateTransform(double rotate)
        {
            // The angle is negated so that positive degrees turn clockwise. For example, 90 gives
            // the matrix (0, -1, 1, 0). The values are rounded to float precision.
            float sinVal = (float)System.Math.Sin(-(rotate * (Math.PI / 180)));
            float cosVal = (float)System.Math.Cos(-(rotate * (Math.PI / 180)));
            this.MultiplyTransform(cosVal, sinVal, -sinVal, cosVal, 0, 0);
        }

        /// <summary>
        /// Draws a barcode at the specified x, y location on this PdfGraphics.
        /// IMPORTANT: PdfBarcode item must be instantiated and properly configured before calling this method.
        /// </summary>
        /// <param name="barcode">Barcode to be drawn.</param>
        /// <param name="x">The x-coordinate of the upper-left corner of the barcode.</param>
        /// <param name="y">The y-coordinate of the upper-left corner of the barcode.</param>
        public void DrawBarcode(PdfBarcode barcode, double x, double y)
        {
            barcode.Left = x;
            barcode.Top = y;
            // The barcode draws itself through this graphics at the given position, so its
            // settings must be complete before this call.
            barcode.TargetGraphics = this;
            barcode.Render();
        }

        /// <summary>
        /// Draws the provided PdfFormXObject to this PdfGraphics.
        /// </summary>
        /// <param name="formXObject">The PdfFormXObject to draw.</param>
        /// <param name="x">X coordinate.</param>
        /// <param name="y">Y coordinate.</param>
        /// <param name="width">The width of the portion of the PdfFormXObject to draw.</param>
        /// <param name="height">The height of the portion of the PdfFormXObject to draw.</param>
        public void DrawFormXObject(PdfFormXObject formXObject, double x, double y, double width, double height)
        {
            this.DrawFormXObject(formXObject, x, y, width, height, 0, PdfFlipDirection.NoFlip);
        }

        /// <summary>
        /// Draws the provided PdfFormXObject to this PdfGraphics.
        /// </summary>
        /// <param name="formXObject">The PdfFormXObject to draw.</param>
        /// <param name="x">X coordinate.</param>
        /// <param name="y">Y coordinate.</param>
        /// <param name="width">The width of the portion of the PdfFormXObject to draw.</param>
        /// <param name="height">The height of the portion of the PdfFormXObject to draw.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that form XObject is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        public void DrawFormXObject(PdfFormXObject formXObject, double x, double y, double width, double height, double rotation)
        {
            this.DrawFormXObject(formXObject, x, y, width, height, rotation, PdfFlipDirection.NoFlip);
        }

        /// <summary>
        /// Draws the provided PdfFormXObject to this PdfGraphics.
        /// </summary>
        /// <param name="formXObject">The PdfFormXObject to draw.</param>
        /// <param name="x">X coordinate.</param>
        /// <param name="y">Y coordinate.</param>
        /// <param name="width">The width of the portion of the PdfFormXObject to draw.</param>
        /// <param name="height">The height of the portion of the PdfFormXObject to draw.</param>
        /// <param name="flipDirection">Direction to flip the image.Image is flipped (mirrored) in directions specified before rotation.</param>
        public void DrawFormXObject(PdfFormXObject formXObject, double x, double y, double width, double height, PdfFlipDirection flipDirection)
        {
            this.DrawFormXObject(formXObject, x, y, width, height, 0, flipDirection);
        }

        /// <summary>
        /// Draws the provided PdfFormXObject to this PdfGraphics.
        /// </summary>
        /// <param name="formXObject">The PdfFormXObject to draw.</param>
        /// <param name="x">X coordinate.</param>
        /// <param name="y">Y coordinate.</param>
        /// <param name="width">The width of the portion of the PdfFormXObject to draw.</param>
        /// <param name="height">The height of the portion of the PdfFormXObject to draw.</param>
        /// <param name="rotation">The angle of rotation in degrees. Zero indicates that form XObject is not rotated.
        /// Positive rotation is clockwise, negative rotation is counter clockwise.</param>
        /// <param name="flipDirection">Direction to flip the image.Image is flipped (mirrored) in directions specified before rotation.</param>
        public void DrawFormXObject(PdfFormXObject formXObject, double x, double y, double width, double height, double rotation, PdfFlipDirection flipDirection)
        {
            if (formXObject == null)
            {
                throw new ArgumentNullException("formXObject", "formXObject cannot be null");
            }

            // Zero width or height would make a zero scale factor, so both are rejected. Negative
            // values pass through unchanged.
            if (width == 0)
            {
                throw new ArgumentOutOfRangeException("width", "Form XObject width cannot be zero");
            }

            if (height == 0)
            {
                throw new ArgumentOutOfRangeException("height", "Form XObject height cannot be zero");
            }

            PdfSvgDrawing formXObjectAsSvg = formXObject as PdfSvgDrawing;

            // An SVG drawing is rendered into its content on first use, before its stream is
            // registered as a resource.
            if (formXObjectAsSvg != null && !formXObjectAsSvg.IsRenderingSvg)
            {
                formXObjectAsSvg.RenderSvgDrawing();
            }

            string name = this.graphicsContainer.RegisterXObject(formXObject.ContentStreamContainer);

            int horizontalFlipConstant = (flipDirection & PdfFlipDirection.VerticalFlip) == PdfFlipDirection.VerticalFlip ? -1 : 1;
            int verticalFlipConstant = (flipDirection & PdfFlipDirection.HorizontalFlip) == PdfFlipDirection.HorizontalFlip ? -1 : 1;

            // The requested size is divided by the form's own size to give scale factors. For
            // example, a 200-wide form drawn at 100 is scaled by 0.5.
            ContentStreamBuilder.DrawXObject(this.contentStream.InternalStream, name, x, y, width, height, rotation, width / formXObject.Width, height / formXObject.Height, horizontalFlipConstant, verticalFlipConstant);
        }

        /// <summary>
        /// Begins a marked-content sequence with the specified tag.
        /// </summary>
        /// <param name="tag">The name of the content group type.</param>
        public void BeginMarkedContent(string tag)
        {
            // Each begin must be matched by an EndMarkedContent on the same graphics; no pairing
            // is checked here.
            ContentStreamBuilder.BeginMarkedContent((Stream)this.contentStream.InternalStream, tag);
        }

        /// <summary>
        /// Begins a marked-content sequence with the specified tag and property list.
        /// </summary>
        /// <param name="tag">The name of the content group type.</param>
        /// <param name="inlineDictionary">The property list as an inline PdfCosDictionary.</param>
        public void BeginMarkedContent(string tag, PdfCosDictionary inlineDictionary)
        {
            ContentStreamBuilder.BeginMarkedContent((Stream)this.contentStream.InternalStream, tag, inlineDictionary);
        }

        /// <summary>
        /// Ends a marked-content sequence.
        /// </summary>
        public void EndMarkedContent()
        {
            ContentStreamBuilder.EndMarkedContent(this.contentStream.InternalStream);
        }
        #endregion
        #endregion
    }
}
