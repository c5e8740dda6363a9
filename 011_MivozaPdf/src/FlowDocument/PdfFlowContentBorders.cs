using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
	/// <summary>
	/// Represents flow document content borders.
	/// </summary>
	public class PdfFlowContentBorders
	{
		private PdfPen _borderTop;

		/// <summary>
		/// Tells an unset side apart from one set to a null pen, which a plain null check cannot
		/// do.
		/// </summary>
		private bool _borderTopIsSet;

		private PdfPen _borderRight;

		private bool _borderRightIsSet;

		private PdfPen _borderBottom;

		private bool _borderBottomIsSet;

		private PdfPen _borderLeft;

		private bool _borderLeftIsSet;

		/// <summary>
		/// Initializes new instance of PdfFlowContentBorders class.
		/// </summary>
		public PdfFlowContentBorders()
		{
		}

		/// <summary>
		/// Initializes new instance of PdfFlowContentBorders class with source borders.
		/// </summary>
		/// <param name="source">Specifies source borders to copy.</param>
		public PdfFlowContentBorders(PdfFlowContentBorders source)
		{
			// Pens are shared with the source rather than copied, so changing a pen object affects
			// both instances.
			_borderTop = source._borderTop;
			_borderTopIsSet = source._borderTopIsSet;
			_borderBottom = source._borderBottom;
			_borderBottomIsSet = source._borderBottomIsSet;
			_borderLeft = source._borderLeft;
			_borderLeftIsSet = source._borderLeftIsSet;
			_borderRight = source._borderRight;
			_borderRightIsSet = source._borderRightIsSet;
		}

		/// <summary>
		/// Initializes new instance of PdfFlowContentBorders class with border.
		/// </summary>
		/// <param name="border">Specifies border to copy.</param>
		public PdfFlowContentBorders(PdfPen border)
		{
			// Goes through the setters so every side is marked as set, even when border is null.
			Top = border;
			Right = border;
			Bottom = border;
			Left = border;
		}

		/// <summary>
		/// Gets or sets top border.
		/// </summary>
		public PdfPen Top
		{
			get
			{
				return _borderTop;
			}
			set
			{
				// Any assignment, including null, marks the side as set.
				_borderTop = value;
				_borderTopIsSet = true;
			}
		}

		/// <summary>
		/// Exposes the top set flag; setting it false makes the side count as unset again while
		/// keeping the pen.
		/// </summary>
		internal bool ListAspect
		{
			get
			{
				return _borderTopIsSet;
			}
			set
			{
				_borderTopIsSet = value;
			}
		}

		/// <summary>
		/// Gets or set right border.
		/// </summary>
		public PdfPen Right
		{
			get
			{
				return _borderRight;
			}
			set
			{
				_borderRight = value;
				_borderRightIsSet = true;
			}
		}

		/// <summary>
		/// Exposes the right set flag, which can be cleared without changing the pen.
		/// </summary>
		internal bool OrderContext
		{
			get
			{
				return _borderRightIsSet;
			}
			set
			{
				_borderRightIsSet = value;
			}
		}

		/// <summary>
		/// Gets or sets bottom border.
		/// </summary>
		public PdfPen Bottom
		{
			get
			{
				return _borderBottom;
			}
			set
			{
				_borderBottom = value;
				_borderBottomIsSet = true;
			}
		}

		/// <summary>
		/// Exposes the bottom set flag, which can be cleared without changing the pen.
		/// </summary>
		internal bool FormatCondition
		{
			get
			{
				return _borderBottomIsSet;
			}
			set
			{
				_borderBottomIsSet = value;
			}
		}

		/// <summary>
		/// Gets or set left border.
		/// </summary>
		public PdfPen Left
		{
			get
			{
				return _borderLeft;
			}
			set
			{
				_borderLeft = value;
				_borderLeftIsSet = true;
			}
		}

		/// <summary>
		/// Exposes the left set flag, which can be cleared without changing the pen.
		/// </summary>
		internal bool CloseDialog
		{
			get
			{
				return _borderLeftIsSet;
			}
			set
			{
				_borderLeftIsSet = value;
			}
		}
	}

	#region pdf flow content collection
	/// <summary>
	/// Represents a collection of flow content elements. 
	/// </summary>
	public class PdfFlowContentCollection : System.Collections.ObjectModel.Collection<PdfFlowContent>
	{
		/// <summary>
		/// Initializes a new instance of PdfFlowContentCollection class.
		/// </summary>
		internal PdfFlowContentCollection()
		{
		}

		#region util methods

		/// <summary>
		/// Inserts flow content into the collection.
		/// </summary>
		/// <param name="index">Position where flow content should be added.</param>
		/// <param name="newItem">flow content that should be added.</param>
		protected override void InsertItem(int index, PdfFlowContent newItem)
		{
			base.InsertItem(index, newItem);
		}

		/// <summary>
		/// Sets flow content into the collection.
		/// </summary>
		/// <param name="index">Position where flow content should be added.</param>
		/// <param name="newItem">flow content that should be added.</param>
		protected override void SetItem(int index, PdfFlowContent newItem)
		{
			base.SetItem(index, newItem);
		}

		/// <summary>
		/// Removes flow content from the collection.
		/// </summary>
		/// <param name="index">Index of flow content to remove.</param>
		protected override void RemoveItem(int index)
		{
			base.RemoveItem(index);
		}

		/// <summary>
		/// Clear the collection.
		/// </summary>
		protected override void ClearItems()
		{
			base.ClearItems();
		}

		#endregion
	}
	#endregion

	#region pdf flow content draw event args
	/// <summary>
	/// Provides data for the flow content draw event.
	/// </summary>
	public class PdfFlowContentDrawEventArgs : System.EventArgs
	{
		private PdfPage _page;

		private PdfFlowContent _content;

		private PdfVisualRectangle _contentBounds;

		private PdfVisualRectangle _contentInnerBounds;

		private PdfVisualRectangle _contentOuterBounds;

		/// <summary>
		/// Only page and content are set here; the three bounds stay default until set through
		/// their internal setters.
		/// </summary>
		internal PdfFlowContentDrawEventArgs(PdfPage page, PdfFlowContent content)
		{
			_page = page;
			_content = content;
		}

		/// <summary>
		/// Gets page where flow content is drawn.
		/// </summary>
		public PdfPage Page
		{
			get
			{
				return _page;
			}
		}

		/// <summary>
		/// Gets flow content.
		/// </summary>
		public PdfFlowContent Content
		{
			get
			{
				return _content;
			}
		}

		/// <summary>
		/// Gets flow content bounds in drawn page.
		/// </summary>
		public PdfVisualRectangle ContentBounds
		{
			get
			{
				return _contentBounds;
			}

			internal set
			{
				_contentBounds = value;
			}
		}

		/// <summary>
		/// Gets flow content inner bounds (bounds without outer margins) in drawn page.
		/// </summary>
		public PdfVisualRectangle ContentInnerBounds
		{
			get
			{
				return _contentInnerBounds;
			}

			internal set
			{
				_contentInnerBounds = value;
			}
		}

		/// <summary>
		/// Gets flow content outer bounds (bounds with outer margins) in drawn page.
		/// </summary>
		public PdfVisualRectangle ContentOuterBounds
		{
			get
			{
				return _contentOuterBounds;
			}

			internal set
			{
				_contentOuterBounds = value;
			}
		}
	}
	#endregion

	#region pdf flow content margins
	/// <summary>
	/// Represents flow document content margins.
	/// </summary>
	public class PdfFlowContentMargins
	{
		private double _left;

		private double _right;

		private double _top;

		private double _bottom;

		/// <summary>
		/// Initializes new instance of flow content margin class.
		/// </summary>
		public PdfFlowContentMargins() : this(0)
		{
		}

		/// <summary>
		/// Initializes new instance of flow content margin class with specified margin.
		/// </summary>
		/// <param name="margins">Specifies margin to copy.</param>
		public PdfFlowContentMargins(double margins)
			: this(margins, margins, margins, margins)
		{
		}

		/// <summary>
		/// Initializes new instance of flow content margin class with specified left, right, top and bottom.
		/// </summary>
		/// <param name="left">Specifies left margin.</param>
		/// <param name="right">Specifies right margin.</param>
		/// <param name="top">Specifies top margin.</param>
		/// <param name="bottom">Specifies bottom margin.</param>
		public PdfFlowContentMargins(double left, double right, double top, double bottom)
		{
			_left = left;
			_right = right;
			_top = top;
			_bottom = bottom;
		}

		/// <summary>
		/// Initializes a new instance of flow content margin class copy of specified instance.
		/// </summary>
		/// <param name="margins">Margins to copy.</param>
		public PdfFlowContentMargins(PdfFlowContentMargins margins)
		{
			// Only this copy constructor checks for null; margins may be negative, since no setter
			// checks them.
			if (margins == null)
			{
				throw new System.ArgumentNullException("margins");
			}
			_left = margins._left;
			_right = margins._right;
			_top = margins._top;
			_bottom = margins._bottom;
		}

		/// <summary>
		/// Gets or sets left margin.
		/// </summary>
		public double Left
		{
			get
			{
				return _left;
			}
			set
			{
				_left = value;
			}
		}

		/// <summary>
		/// Gets or sets right margin.
		/// </summary>
		public double Right
		{
			get
			{
				return _right;
			}
			set
			{
				_right = value;
			}
		}

		/// <summary>
		/// Gets or sets top margin.
		/// </summary>
		public double Top
		{
			get
			{
				return _top;
			}
			set
			{
				_top = value;
			}
		}

		/// <summary>
		/// Gets or sets bottom margin.
		/// </summary>
		public double Bottom
		{
			get
			{
				return _bottom;
			}
			set
			{
				_bottom = value;
			}
		}
	}
	#endregion
}
