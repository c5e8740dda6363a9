using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
	/// <summary>
	/// Represents FormXObject flow document content.
	/// </summary>
	public class PdfFlowFormXObjectContent : PdfFlowContent
	{
		/// <summary>
		/// Drawn by Draw after the background; its own size is the default when no width or
		/// height is set.
		/// </summary>
		private PdfFormXObject _formXObject;

		private int _layoutResult;

		/// <summary>
		/// Counts layout attempts since reset; only the first may refuse the content, so it cannot
		/// be refused forever.
		/// </summary>
		private int _pageCount;

		private bool _isRelativeSize;

		private double _width;

		private double _height;

		private PdfGraphicAlign _horizontalAlign;

		private PdfGraphicAlign _verticalAlign;

		/// <summary>
		/// Initializes new instance of PdfFlowFormXObjectContent class with specified formXObject.
		/// </summary>
		/// <param name="formXObject">The formXObject.</param>
		public PdfFlowFormXObjectContent(PdfFormXObject formXObject) : this(formXObject, 0, 0)
		{
		}

		/// <summary>
		/// Intitializes new instance of PdfFlowFormXObjectContent class with formXObject, width and height.
		/// </summary>
		/// <param name="formXObject">The formXObject.</param>
		/// <param name="width">Specifies FormXObject width.</param>
		/// <param name="height">Specifies FormXObject height.</param>
		public PdfFlowFormXObjectContent(PdfFormXObject formXObject, double width, double height)
		{
			if (formXObject == null)
			{
				throw new System.ArgumentNullException("formXObject");
			}
			_formXObject = formXObject;

			// Zero in both uses the FormXObject's own size; zero in one derives that side from the
			// aspect ratio.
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
		/// Gets or sets FormXObject width.
		/// </summary>
		public double FormXObjectWidth
		{
			get
			{
				return _width;
			}
			set
			{
				if (value < 0)
				{
					throw new System.ArgumentOutOfRangeException("FormXObjectWidth");
				}
				_width = value;
			}
		}

		/// <summary>
		/// Gets or sets FormXObject height.
		/// </summary>
		public double FormXObjectHeight
		{
			get
			{
				return _height;
			}
			set
			{
				if (value < 0)
				{
					throw new System.ArgumentOutOfRangeException("FormXObjectHeight");
				}
				_height = value;
			}
		}

		/// <summary>
		/// Determines horizontal align of FormXObject content.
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
		/// Determines vertical align of FormXObject content.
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
		/// Gets FormXObject content height for specified width. 
		/// </summary>
		/// <param name="width">Specifies maximum allowed width.</param>
		/// <returns>Content height.</returns>
		public override double GetContentHeight(double width)
		{
			// The height is cached per width, so only a new width causes a new layout.
			if (widthForContentHeight != width)
			{
				widthForContentHeight = width;
				double topMargin = 0;
				PdfVisualRectangle[] visualRectangles = { new PdfVisualRectangle(), new PdfVisualRectangle(), new PdfVisualRectangle() };
				// first call reset pageCount on layout
				BeginLayout();
				// The huge height stops the vertical fit test from failing, so only width can
				// reject the content.
				Layout(0, 0, width, 999999999d, visualRectangles, ref topMargin);
				// reset pageCount count
				_pageCount = 0;
				contentHeight = visualRectangles[2].Height;
			}
			return contentHeight;
		}

		/// <summary>
		/// Content that does not fit goes whole into slot 1 for the next area; it is never split.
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
		/// Bounds get the FormXObject rectangle (0), with inner margins (1) and with outer margins
		/// (2); returns 1 when placed, -1 when refused.
		/// </summary>
		internal override int Layout(double left, double top, double availableWidth, double availableHeight, PdfVisualRectangle[] bounds, ref double usedHeight)
		{
			PdfPoint logPosition = new PdfPoint();
			PdfSize imageSize = new PdfSize();
			PdfPoint marginLocation = new PdfPoint();
			PdfSize marginSize = new PdfSize();

			usedHeight = 0;

			_pageCount++;

			// check FormXObject size
			double fa = _formXObject.Width * 1d / _formXObject.Height;

			if (_width == 0 && _height == 0)
			{
				imageSize.Width = _formXObject.Width;
				imageSize.Height = _formXObject.Height;
			}
			else
			{
				if (_isRelativeSize)
				{
					// Percent of free space, for example 25 of 800 gives 200.
					imageSize.Width = availableWidth * _width / 100;
					imageSize.Height = availableHeight * _height / 100;
				}
				else
				{
					imageSize.Width = _width;
					imageSize.Height = _height;
				}

				if (_height == 0)
				{
					imageSize.Height = imageSize.Width / fa;
				}
				else if (_width == 0)
				{
					imageSize.Width = imageSize.Height * fa;
				}
			}

			// check if FormXObject is too big and can't be displayed
			_layoutResult = 1;

			// Bottom margins are left out of the height test, so they may overflow the free space.
			if (imageSize.Width + InnerMargins.Left + InnerMargins.Right + OuterMargins.Left + OuterMargins.Right > availableWidth)
			{
				// After the first attempt an item that is too wide is placed anyway, which
				// prevents an endless move to the next area.
				if (_pageCount == 1)
				{
					_layoutResult = -1;
				}
			}
			else if (imageSize.Height + InnerMargins.Top + OuterMargins.Top > availableHeight && _pageCount == 1)
			{
				_layoutResult = -1;
			}
			// A refused item keeps zero positions and sizes, so every bound is a zero-sized
			// rectangle at left and top.
			if (_layoutResult == 1)
			{
				// allocate full space for FormXObject and margins
				marginSize.Width = imageSize.Width + InnerMargins.Left + InnerMargins.Right;
				marginSize.Height = imageSize.Height + InnerMargins.Top + InnerMargins.Bottom;

				// align FormXObject horizontally
				switch (_horizontalAlign)
				{
					case PdfGraphicAlign.Near:
						// set position on left
						logPosition.X = OuterMargins.Left + InnerMargins.Left;
						break;

					case PdfGraphicAlign.Center:
						// set position in center
						logPosition.X = (availableWidth - imageSize.Width) / 2;

						// adjust horizontal position
						if (logPosition.X < InnerMargins.Left + OuterMargins.Left)
						{
							logPosition.X = InnerMargins.Left + OuterMargins.Left;
						}
						break;

					case PdfGraphicAlign.Far:
						// set position on right
						logPosition.X = availableWidth - imageSize.Width - InnerMargins.Right - OuterMargins.Right;
						break;
				}

				// align FormXObject vertically
				switch (_verticalAlign)
				{
					case PdfGraphicAlign.Near:
						// set position on top
						logPosition.Y = OuterMargins.Top + InnerMargins.Top;

						// used space is equal to FormXObject height and margins in all cases because content height is needed
						usedHeight = imageSize.Height + InnerMargins.Top + InnerMargins.Bottom + OuterMargins.Top + OuterMargins.Bottom;
						break;

					// Uses the full available height as used height, which is huge when only
					// measuring.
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

					// May go above the top margins when the object is taller than the space, since
					// nothing clamps it.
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
			// set FormXObject bounds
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

		internal override void Draw(PdfGraphics graphics, double left, double top, double width, double height, PdfVisualRectangle[] bounds)
		{
			// draw content background
			if (Background != null)
			{
				graphics.DrawRectangle(Background, bounds[1].Left, bounds[1].Top, bounds[1].Width, bounds[1].Height);
			}

			// Drawn after the background so the background stays behind it.
			graphics.DrawFormXObject(_formXObject, bounds[0].Left, bounds[0].Top, bounds[0].Width, bounds[0].Height);
		}
	}
}
