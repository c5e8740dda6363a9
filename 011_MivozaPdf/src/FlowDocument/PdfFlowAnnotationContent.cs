using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
	/// <summary>
	/// Represents annotation flow document content.
	/// </summary>
	public class PdfFlowAnnotationContent : PdfFlowContent
	{
		/// <summary>
		/// Held until drawing, when it is added to the page's annotations and given its position or
		/// rectangle.
		/// </summary>
		private PdfAnnotation _image;

		/// <summary>
		/// 1 when the last layout placed the content, -1 when it was refused on the first attempt.
		/// </summary>
		private int _layoutResult;

		/// <summary>
		/// Counts layout attempts since the last reset; only the first attempt may refuse the
		/// content, so a later attempt always places it.
		/// </summary>
		private int _pageCount;

		private bool _isRelativeSize;

		private double _width;

		private double _height;

		private PdfGraphicAlign _horizontalAlign;

		private PdfGraphicAlign _verticalAlign;

		/// <summary>
		/// Initializes new instance of PdfFlowAnnotationContent class with annotation.
		/// </summary>
		/// <param name="annotation">The annotation.</param>
		public PdfFlowAnnotationContent(PdfAnnotation annotation) : this(annotation, 0, 0)
		{
		}

		/// <summary>
		/// Intitializes new instance of PdfFlowAnnotationContent class with annotation, width and height.
		/// </summary>
		/// <param name="annotation">The annotation.</param>
		/// <param name="width">Specifies annotation width.</param>
		/// <param name="height">Specifies annotation height.</param>
		public PdfFlowAnnotationContent(PdfAnnotation annotation, double width, double height)
		{
			if (annotation == null)
			{
				throw new System.ArgumentNullException("annotation");
			}
			_image = annotation;

			// Zero in both means the annotation's own rectangle size is used; zero in one means
			// that side follows the aspect ratio.
			_width = width;
			_height = height;
			_pageCount = 0;
			_isRelativeSize = false;
			_horizontalAlign = PdfGraphicAlign.Near;
			_verticalAlign = PdfGraphicAlign.Near;
		}

		/// <summary>
		/// Determines if content size are relative to available space.
		/// </summary>
		public bool SizeIsRelativeToAvailableSpace
		{
			get
			{
				return _isRelativeSize;
			}
			set
			{
				_isRelativeSize = value;
			}
		}

		/// <summary>
		/// Gets or sets annotation width.
		/// </summary>
		public double AnnotationWidth
		{
			get
			{
				return _width;
			}
			set
			{
				if (value < 0)
				{
					throw new System.ArgumentOutOfRangeException("AnnotationWidth");
				}
				_width = value;
			}
		}

		/// <summary>
		/// Gets or sets annotation height.
		/// </summary>
		public double AnnotationHeight
		{
			get
			{
				return _height;
			}
			set
			{
				if (value < 0)
				{
					throw new System.ArgumentOutOfRangeException("AnnotationHeight");
				}
				_height = value;
			}
		}

		/// <summary>
		/// Determines horizontal align of image content.
		/// </summary>
		public PdfGraphicAlign HorizontalAlign
		{
			get
			{
				return _horizontalAlign;
			}
			set
			{
				_horizontalAlign = value;
			}
		}

		/// <summary>
		/// Determines vertical align of image content.
		/// </summary>
		public PdfGraphicAlign VerticalAlign
		{
			get
			{
				return _verticalAlign;
			}
			set
			{
				_verticalAlign = value;
			}
		}

		/// <summary>
		/// Gets annotation content height for specified width. 
		/// </summary>
		/// <param name="width">Specifies maximum allowed width.</param>
		/// <returns>Content height.</returns>
		public override double GetContentHeight(double width)
		{
			// Layout runs once per distinct width and the height is cached, so a repeated call
			// with the same width costs nothing.
			if (widthForContentHeight != width)
			{
				widthForContentHeight = width;
				double topMargin = 0;
				PdfVisualRectangle[] visualRectangles = { new PdfVisualRectangle(), new PdfVisualRectangle(), new PdfVisualRectangle() };
				// first call reset pageCount on layout
				BeginLayout();
				// A very large height means the vertical fit test cannot fail, so only width can
				// reject the content; the returned height includes outer margins.
				Layout(0, 0, width, 999999999d, visualRectangles, ref topMargin);
				// reset pageCount count
				_pageCount = 0;
				contentHeight = visualRectangles[2].Height;
			}
			return contentHeight;
		}

		/// <summary>
		/// Returns the content in slot 0 when it fits the given space, otherwise in slot 1 so that
		/// it moves on whole; it is never split.
		/// </summary>
		internal override PdfFlowContent[] Split(double availableWidth, double availableHeight)
		{
			PdfFlowContent[] splitted = new PdfFlowContent[2];

			double dummyTopMargin = 0;
			PdfVisualRectangle[] visualRectanges = { new PdfVisualRectangle(), new PdfVisualRectangle(), new PdfVisualRectangle() };
			// first call reset pageCount on layout
			BeginLayout();
			int result = Layout(0, 0, availableWidth, availableHeight, visualRectanges, ref dummyTopMargin);
			// reset pageCount count
			_pageCount = 0;

			if (result == 1)
			{
				splitted[0] = this;
				splitted[1] = null;
			}
			else
			{
				splitted[0] = null;
				splitted[1] = this;
			}

			return splitted;
		}

		internal override void BeginLayout()
		{
			_pageCount = 0;
		}

		/// <summary>
		/// Fills bounds with the image rectangle (0), the rectangle with inner margins (1) and the
		/// one with outer margins too (2), and returns 1 when placed or -1 when refused.
		/// </summary>
		internal override int Layout(double left, double top, double availableWidth, double availableHeight, PdfVisualRectangle[] bounds, ref double usedHeight)
		{
			PdfPoint logPosition = new PdfPoint();
			PdfSize imageSize = new PdfSize();
			PdfPoint marginLocation = new PdfPoint();
			PdfSize marginSize = new PdfSize();

			usedHeight = 0;

			// Must come before the fit test, which treats a count of 1 as the first attempt.
			_pageCount++;

			// check image size
			double width = _image.VisualRectangle.Width;
			double height = _image.VisualRectangle.Height;
			// Aspect ratio used to derive a missing side; for a 200 x 100 rectangle it is 2, so a
			// width of 50 gives a height of 25. A zero source height makes it infinite or NaN.
			double fa = width * 1d / height;

			if (_width == 0 && _height == 0)
			{
				imageSize.Width = width;
				imageSize.Height = height;
			}
			else
			{
				if (_isRelativeSize)
				{
					// Relative sizes are percentages of the free space: 50 with 400 available
					// gives 200.
					imageSize.Width = availableWidth * _width / 100;
					imageSize.Height = availableHeight * _height / 100;
				}
				else
				{
					imageSize.Width = _width;
					imageSize.Height = _height;
				}

				// The derived side always follows the ratio of the annotation's own rectangle,
				// even when the given side is a percentage.
				if (_height == 0)
				{
					imageSize.Height = imageSize.Width / fa;
				}
				else if (_width == 0)
				{
					imageSize.Width = imageSize.Height * fa;
				}
			}

			// check if image is too big and can't be displayed
			_layoutResult = 1;

			// Width is checked against all four horizontal margins, height only against the top
			// margins, so bottom margins may overflow the space.
			if (imageSize.Width + InnerMargins.Left + InnerMargins.Right + OuterMargins.Left + OuterMargins.Right > availableWidth)
			{
				// On later attempts an oversized item is still placed rather than refused again,
				// which keeps it from being pushed forward forever.
				if (_pageCount == 1)
				{
					_layoutResult = -1;
				}
			}
			else if (imageSize.Height + InnerMargins.Top + OuterMargins.Top > availableHeight && _pageCount == 1)
			{
				_layoutResult = -1;
			}
			// When refused, positions and sizes stay zero, so all three bounds come out as zero
			// rectangles at left and top.
			if (_layoutResult == 1)
			{
				// allocate full space for image and margins
				marginSize.Width = imageSize.Width + InnerMargins.Left + InnerMargins.Right;
				marginSize.Height = imageSize.Height + InnerMargins.Top + InnerMargins.Bottom;

				// align image horizontally
				switch (_horizontalAlign)
				{
					case PdfGraphicAlign.Near:
						// set position on left
						logPosition.X = OuterMargins.Left + InnerMargins.Left;
						break;

					// The clamp keeps the image from starting inside the left margins when it is
					// wider than the free space.
					case PdfGraphicAlign.Center:
						// set position in center
						logPosition.X = (availableWidth - imageSize.Width) / 2;

						// adjust horizontal position
						if (logPosition.X < InnerMargins.Left + OuterMargins.Left)
						{
							logPosition.X = InnerMargins.Left + OuterMargins.Left;
						}
						break;

					// Unlike Center, this is not clamped and can go negative when the image is
					// wider than the space.
					case PdfGraphicAlign.Far:
						// set position on right
						logPosition.X = availableWidth - imageSize.Width - InnerMargins.Right - OuterMargins.Right;
						break;
				}

				// align image vertically
				switch (_verticalAlign)
				{
					case PdfGraphicAlign.Near:
						// set position on top
						logPosition.Y = OuterMargins.Top + InnerMargins.Top;

						// used space is equal to image height and margins in all cases because content height is needed
						usedHeight = imageSize.Height + InnerMargins.Top + InnerMargins.Bottom + OuterMargins.Top + OuterMargins.Bottom;
						break;

					// Centering uses the whole available height, so in GetContentHeight it reports
					// a used height near the huge measuring value.
					case PdfGraphicAlign.Center:
						// set position in center
						logPosition.Y = (availableHeight - imageSize.Height) / 2;

						// adjust vertical position
						if (logPosition.Y < InnerMargins.Top + OuterMargins.Top)
						{
							logPosition.Y = InnerMargins.Top + OuterMargins.Top;
						}

						// used space is equal to available space
						usedHeight = availableHeight;
						break;

					// Not clamped either; the top can fall above the margins when the image is
					// taller than the space.
					case PdfGraphicAlign.Far:
						// set position on bottom
						logPosition.Y = availableHeight - imageSize.Height - InnerMargins.Bottom - OuterMargins.Bottom;

						// used space is equal to available space
						usedHeight = availableHeight;
						break;
				}

				// calculate margin position
				marginLocation.X = logPosition.X - InnerMargins.Left;
				marginLocation.Y = logPosition.Y - InnerMargins.Top;
			}
			// set image bounds
			bounds[0].Left = left + logPosition.X;
			bounds[0].Top = top + logPosition.Y;
			bounds[0].Width = imageSize.Width;
			bounds[0].Height = imageSize.Height;

			// set local and global inner bounds
			bounds[1].Left = left + marginLocation.X;
			bounds[1].Top = top + marginLocation.Y;
			bounds[1].Width = marginSize.Width;
			bounds[1].Height = marginSize.Height;

			// set local and global outer bounds
			bounds[2].Left = left + marginLocation.X - OuterMargins.Left;
			bounds[2].Top = top + marginLocation.Y - OuterMargins.Top;
			bounds[2].Width = marginSize.Width + OuterMargins.Left + OuterMargins.Right;
			bounds[2].Height = marginSize.Height + OuterMargins.Top + OuterMargins.Bottom;

			return _layoutResult;
		}

		/// <summary>
		/// Draws the background over the inner-margin rectangle first so the annotation sits above
		/// it.
		/// </summary>
		internal override void Draw(PdfGraphics graphics, double left, double top, double width, double height, PdfVisualRectangle[] bounds)
		{
			// draw content background
			if (Background != null)
			{
				graphics.DrawRectangle(Background, bounds[1].Left, bounds[1].Top, bounds[1].Width, bounds[1].Height);
			}

			// add annotation to page
			PdfPage page = (graphics.GraphicsContainer as PdfPage);

			// annotation can only be added on page
			if (page != null)
			{
				// Added on every draw, so drawing the same content twice adds the annotation
				// twice.
				page.Annotations.Add(_image);
				if (this._image is PdfTextAnnotation)
				{
					// note annotation has fixed width and height so visual rectangle can't be used
					(this._image as PdfTextAnnotation).Location = new PdfPoint(bounds[0].Left, bounds[0].Top);
				}
				else if (this._image is PdfFileAttachmentAnnotation)
				{
					// note annotation has fixed width and height so visual rectangle can't be used
					(this._image as PdfFileAttachmentAnnotation).Location = new PdfPoint(bounds[0].Left, bounds[0].Top);
				}
				else
				{
					// The annotation object itself is changed, so its later size feeds any new
					// layout of this content.
					this._image.VisualRectangle = bounds[0];
				}
			}
		}
	}
}
