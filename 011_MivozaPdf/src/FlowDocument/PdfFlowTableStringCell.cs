/*
 * Lays out and draws a plain-text table cell in a flow document: it measures the height the text
 * needs at a given width, splits the text at a height limit, and draws it inside the cell's
 * margins and borders. Measuring, splitting and drawing all shrink the text width by the same
 * amounts: the inner margins plus half the width of each border pen. Because of this, multiline
 * text wraps the same way in all three. ReduceStore keeps the height for the last width it was
 * asked about. The copy constructor gives each new cell its own margins object, so FormatClient
 * can change one split piece without touching the other.
 */
using System.Collections.Generic;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;

namespace Mivoza.Pdf.FlowDocument
{
	/// <summary>
	/// Represents flow document table string cell.
	/// </summary>
	public class PdfFlowTableStringCell : PdfFlowTableCell
	{
		private string content;
		private bool multiline;
		private bool forceLongWordsWrap;
		private PdfBrush color;
		private PdfFont font;

		#region Ctor

		/// <summary>
		/// Initializes a new instance of the PdfFlowTableStringCell class.
		/// </summary>
		public PdfFlowTableStringCell()
			: this("")
		{
		}

		/// <summary>
		/// Initializes a new instance of the PdfFlowTableStringCell class.
		/// </summary>
		/// <param name="content">The content string.</param>
		public PdfFlowTableStringCell(string content)
			: this(content, false)
		{
		}

		/// <summary>
		/// Initializes a new instance of the PdfFlowTableStringCell class.
		/// </summary>
		/// <param name="content">The content string.</param>
		/// <param name="multiline">The value indicating whether text should be multiline.</param>
		public PdfFlowTableStringCell(string content, bool multiline)
		{
			this.content = content;
			this.multiline = multiline;
			// New cells use 10-point Helvetica with a black brush until Font or Color is set. A
			// cell built with the parameterless or one-argument constructor is single-line.
			this.font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
			this.color = new PdfBrush(PdfRgbColor.Black);
		}

		/// <summary>
		/// Initializes a new instance of the PdfFlowTableStringCell class.
		/// </summary>
		/// <param name="source">The source PdfTableStringCell.</param>
		public PdfFlowTableStringCell(PdfFlowTableStringCell source)
		{
			// Copies a cell for splitting and duplication. The text settings and the font and
			// brush objects are shared, while margins and borders are cloned.
			this.content = source.content;
			this.multiline = source.multiline;
			this.forceLongWordsWrap = source.forceLongWordsWrap;

			this.Background = source.Background;
			this.color = source.color; //no new clone, not changable
			this.font = source.font; //no new clone, not changable

			// A separate margins object lets FormatClient zero the top or bottom margin of a split
			// piece without changing the source cell's margins.
			this.InnerMargins = new PdfFlowContentMargins(source.InnerMargins);
			if (source.Borders != null)
			{
				this.Borders = new PdfFlowContentBorders(source.Borders);
				// DisableConfig is copied only when the source has borders; otherwise the new cell
				// keeps its default.
				this.DisableConfig = source.DisableConfig;
			}
			this.HorizontalAlign = source.HorizontalAlign;
			// PublishProcess and OrderCommand are reset to false on the copy rather than taken
			// from the source.
			this.PublishProcess = false;
			this.VerticalAlign = source.VerticalAlign;
			this.OrderCommand = false;

			this.ColSpan = source.ColSpan;
			this.RowSpan = source.RowSpan;
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets or sets content.
		/// </summary>
		public string Content
		{
			get { return this.content; }
			set { this.content = value; }
		}

		/// <summary>
		/// Gets or sets if text should be multiline.
		/// </summary>
		public bool Multiline
		{
			get { return this.multiline; }
			set { this.multiline = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether long words should be cut to size of the cell.
		/// </summary>
		public bool ForceLongWordsWrap
		{
			get { return this.forceLongWordsWrap; }
			set { this.forceLongWordsWrap = value; }
		}

		/// <summary>
		/// Gets or sets text color.
		/// </summary>
		public PdfBrush Color
		{
			get { return this.color; }
			set { this.color = value; }
		}

		/// <summary>
		/// Gets or sets text font.
		/// </summary>
		public PdfFont Font
		{
			get { return this.font; }
			set { this.font = value; }
		}

		#endregion

		#region Methods

		/// <summary>
		/// Duplicate cell.
		/// </summary>
		/// <returns>Duplicate cell.</returns>
		internal override PdfFlowTableCell AttachPane()
		{
			return new PdfFlowTableStringCell(this);
		}

		/// <summary>
		/// Duplicate cell.
		/// </summary>
		/// <returns>Duplicate cell.</returns>
		internal override PdfFlowTableCell DisposeActivator()
		{
			// Returns a copy that keeps the copy constructor's settings but has no text.
			PdfFlowTableStringCell newCell = AttachPane() as PdfFlowTableStringCell;
			newCell.content = "";
			return newCell;
		}

		/// <summary>
		/// Calculate cell height.
		/// </summary>
		/// <param name="cellWidth">The cell width.</param>
		/// <returns>The cell height.</returns>
		internal override double ReduceStore(double cellWidth)
		{
			// The height is recomputed only when the width differs from the last one measured;
			// otherwise the stored cellHeight is returned as is.
			if (this.widthForCellHeight != cellWidth)
			{
				this.widthForCellHeight = cellWidth;

				#region Calculate height

				this.cellHeight = 0;

				// Each border adds half its pen width, since a stroke is centred on the cell edge;
				// a missing pen adds 0.
				PdfPen rightBorderPen = this.CleanDevice();
				double topRightBorderLine = rightBorderPen != null ? (rightBorderPen.Width / 2) : 0;

				PdfPen bottomBorderPen = this.ProcessStub();
				double bottomBorderLine = bottomBorderPen != null ? (bottomBorderPen.Width / 2) : 0;

				PdfPen topLeftBorderPen = this.AllocateMenuItem();
				double topLeftBorderLine = topLeftBorderPen != null ? (topLeftBorderPen.Width / 2) : 0;

				PdfPen bottomRightBorderPen = this.JoinSymbol();
				double bottomRightBorderLine = bottomRightBorderPen != null ? (bottomRightBorderPen.Width / 2) : 0;

				if (!string.IsNullOrEmpty(this.content) && this.font != null)
				{
					this.cellHeight = this.InnerMargins.Top + this.InnerMargins.Bottom;
					this.cellHeight += topRightBorderLine;
					this.cellHeight += topLeftBorderLine;

					if (this.multiline)
					{

						// Wrapped text is measured in the inner width. A 100-wide cell with side
						// margins of 2 and 2 and JoinSymbol and ProcessStub pens 1 wide leaves
						// 100-2-2-0.5-0.5 = 95.
						this.cellHeight += PdfTextEngine.GetStringHeight(this.content, this.font, cellWidth - this.InnerMargins.Left - this.InnerMargins.Right - bottomRightBorderLine - bottomBorderLine, this.forceLongWordsWrap); 

					}
					else
					{
						// A single line counts as exactly the font size, whatever the width.
						this.cellHeight += this.font.Size;
					}
				}
				else
				{
					// Empty or null text, or a missing font, falls back to the base cell's
					// measurement.
					this.cellHeight = base.ReduceStore(cellWidth);
				}

				#endregion
			}
			return this.cellHeight;
		}

		/// <summary>
		/// Split cells as height constrains.
		/// </summary>
		/// <param name="cellWidth">The cell width.</param>
		/// <param name="availableHeight">The available height.</param>
		/// <returns>List of cells.</returns>
		internal override PdfFlowTableCell[] FormatClient(double cellWidth, double availableHeight)
		{
			// Returns two pieces: the first holds what fits in availableHeight and the second
			// holds the rest. The first piece's bottom margin and the second's top margin are
			// zeroed, so the margins are not repeated at the split.
			PdfFlowTableStringCell newFirstCell = null;
			PdfFlowTableStringCell newSecondCell = this;

			PdfPen topRightBorderPen, bottomRightBorderPen, bottomBorderPen;
			double topRightBorderLine, bottomRightBorderLine, bottomBorderLine;

			if (this.multiline)
			{
				#region Calculate border width
				topRightBorderPen = this.CleanDevice();
				topRightBorderLine = topRightBorderPen != null ? (topRightBorderPen.Width / 2) : 0;

				bottomRightBorderPen = JoinSymbol();
				bottomRightBorderLine = bottomRightBorderPen != null ? (bottomRightBorderPen.Width / 2) : 0;

				bottomBorderPen = this.ProcessStub();
				bottomBorderLine = bottomBorderPen != null ? (bottomBorderPen.Width / 2) : 0;
				#endregion

				// The height budget subtracts only the top margin and half the CleanDevice pen,
				// because the first piece will have no bottom margin. GetStringInBox returns the
				// leading text that fits in that box.
				string realString = Mivoza.Pdf.Graphics.Text.PdfTextEngine.GetStringInBox(this.content, this.font, cellWidth - this.InnerMargins.Left - this.InnerMargins.Right - bottomRightBorderLine - bottomBorderLine, availableHeight - this.InnerMargins.Top - topRightBorderLine, this.forceLongWordsWrap);

				if (realString != "")
				{
					newFirstCell = new PdfFlowTableStringCell(this);
					newFirstCell.content = realString;
					newFirstCell.InnerMargins.Bottom = 0;
					newFirstCell.ColSpan = this.ColSpan;
					newFirstCell.RowSpan = this.RowSpan;

					newSecondCell = new PdfFlowTableStringCell(this);
					// The remainder is cut by length, so this relies on realString being an exact
					// prefix of content.
					newSecondCell.content = this.content.Substring(realString.Length);
					newSecondCell.InnerMargins.Top = 0;
					newSecondCell.ColSpan = this.ColSpan;
					newSecondCell.RowSpan = this.RowSpan;
				}
				else
				{
					// When nothing fits, the first piece is left empty and flagged with ListImage,
					// and the second piece keeps all of the text.
					newFirstCell = new PdfFlowTableStringCell(this);
					newFirstCell.content = "";
					newFirstCell.InnerMargins.Bottom = 0;
					newFirstCell.ColSpan = this.ColSpan;
					newFirstCell.RowSpan = this.RowSpan;
					newFirstCell.ListImage = true;

					newSecondCell = new PdfFlowTableStringCell(this);
					newSecondCell.InnerMargins.Top = 0;
					newSecondCell.ColSpan = this.ColSpan;
					newSecondCell.RowSpan = this.RowSpan;
				}
			}
			else
			{
				#region Calculate height
				// A single line cannot be broken, so the whole text moves as one unit.
				double cellHeight = this.ReduceStore(cellWidth);
				#endregion

				// The test is strict: with a height of 15 and an availableHeight of 15, the text
				// goes to the second piece.
				if (cellHeight < availableHeight)
				{
					newFirstCell = new PdfFlowTableStringCell(this);
					newFirstCell.InnerMargins.Bottom = 0;
					newFirstCell.ColSpan = this.ColSpan;
					newFirstCell.RowSpan = this.RowSpan;

					newSecondCell = new PdfFlowTableStringCell(this);
					newSecondCell.content = "";
					newSecondCell.InnerMargins.Top = 0;
					newSecondCell.ColSpan = this.ColSpan;
					newSecondCell.RowSpan = this.RowSpan;
					// The empty second piece is flagged with ListImage, in the same way as the
					// empty first pieces in the other branches.
					newSecondCell.ListImage = true;
				}
				else
				{
					newFirstCell = new PdfFlowTableStringCell(this);
					newFirstCell.content = "";
					newFirstCell.InnerMargins.Bottom = 0;
					newFirstCell.ColSpan = this.ColSpan;
					newFirstCell.RowSpan = this.RowSpan;
					newFirstCell.ListImage = true;

					newSecondCell = new PdfFlowTableStringCell(this);
					newSecondCell.InnerMargins.Top = 0;
					newSecondCell.ColSpan = this.ColSpan;
					newSecondCell.RowSpan = this.RowSpan;
				}
			}
			return new PdfFlowTableCell[] { newFirstCell, newSecondCell };
		}

		/// <summary>
		/// Draw cell in selected position.
		/// </summary>
		/// <param name="graphics">The graphics to draw on.</param>
		/// <param name="index">The cell index.</param>
		/// <param name="x">The X position.</param>
		/// <param name="y">The Y position.</param>
		/// <param name="width">The cell width.</param>
		/// <param name="height">The cell height.</param>
		internal override void EditSelection(PdfGraphics graphics, int index, double x, double y, double width, double height)
		{
			// base.ToggleReference runs before the borders are drawn by UpdateTreeNode, and the
			// text is drawn last, on top.
			base.ToggleReference(graphics, index, x, y, width, height);

			PdfPen topRightBorderPen, topLeftBorderPen, bottomRightBorderPen, bottomBorderPen;
			double topRightBorderLine, topLeftBorderLine, bottomRightBorderLine, bottomBorderLine;

			#region Calculate border width
			topRightBorderPen = this.CleanDevice();
			topRightBorderLine = topRightBorderPen != null ? (topRightBorderPen.Width / 2) : 0;

			bottomRightBorderPen = JoinSymbol();
			bottomRightBorderLine = bottomRightBorderPen != null ? (bottomRightBorderPen.Width / 2) : 0;

			bottomBorderPen = this.ProcessStub();
			bottomBorderLine = bottomBorderPen != null ? (bottomBorderPen.Width / 2) : 0;

			topLeftBorderPen = this.AllocateMenuItem();
			topLeftBorderLine = topLeftBorderPen != null ? (topLeftBorderPen.Width / 2) : 0;
			#endregion

			base.UpdateTreeNode(graphics, topRightBorderPen, bottomBorderPen, topLeftBorderPen, bottomRightBorderPen, x, y, width, height);

			if (this.content != null && this.font != null && this.color != null)
			{
				PdfStringAppearanceOptions appearanceOptions = new PdfStringAppearanceOptions();
				appearanceOptions.Brush = this.color;
				appearanceOptions.Font = this.font;

				PdfStringLayoutOptions layoutOptions = new PdfStringLayoutOptions();
				// The text starts at the inner corner: the margin plus half the JoinSymbol pen
				// horizontally, and the margin plus half the CleanDevice pen vertically.
				layoutOptions.X = x + this.InnerMargins.Left + bottomRightBorderLine;
				layoutOptions.Y = y + this.InnerMargins.Top + topRightBorderLine;

				#region Set alignment 
				PdfGraphicAlign horizontalAlign = this.ResolveBookmark(index);
				switch (horizontalAlign)
				{
					case PdfGraphicAlign.Near:
						layoutOptions.HorizontalAlign = PdfStringHorizontalAlign.Left;
						break;
					case PdfGraphicAlign.Center:
						layoutOptions.HorizontalAlign = PdfStringHorizontalAlign.Center;
						if (this.multiline == false)
						{
							// A single line is anchored at the cell's horizontal middle, x +
							// width/2, with margins ignored. Multiline text keeps the left inner
							// edge and is centred within layoutOptions.Width.
							layoutOptions.X = x + width / 2;
						}
						break;
					case PdfGraphicAlign.Far:
						layoutOptions.HorizontalAlign = PdfStringHorizontalAlign.Right;
						if (this.multiline == false)
						{
							// A right-aligned single line is anchored at the right inner edge. For
							// example, x 0, width 100, right margin 2 and a 1-wide ProcessStub pen
							// give 100-2-0.5 = 97.5.
							layoutOptions.X = x + width - this.InnerMargins.Right - bottomBorderLine;
						}
						break;
				}

				PdfGraphicAlign verticalAlign = this.ListPciture(index);
				switch (verticalAlign)
				{
					case PdfGraphicAlign.Near:
						layoutOptions.VerticalAlign = PdfStringVerticalAlign.Top;
						break;
					case PdfGraphicAlign.Center:
						layoutOptions.VerticalAlign = PdfStringVerticalAlign.Middle;
						if (this.multiline == false)
						{
							// A single line is anchored at the cell's vertical middle, y +
							// height/2, with margins ignored.
							layoutOptions.Y = y + height / 2;
						}
						break;
					case PdfGraphicAlign.Far:
						layoutOptions.VerticalAlign = PdfStringVerticalAlign.Bottom;
						if (this.multiline == false)
						{
							// A bottom-aligned single line is anchored above the bottom margin and
							// half the AllocateMenuItem pen.
							layoutOptions.Y = y + height - this.InnerMargins.Bottom - topLeftBorderLine;
						}
						break;
				}
				#endregion

				if (this.multiline)
				{
					// Only multiline text gets a box. Its width equals the width ReduceStore
					// measured with, so lines break where the measured height assumed they would.
					layoutOptions.Width = width - this.InnerMargins.Left - this.InnerMargins.Right - bottomRightBorderLine - bottomBorderLine;

					// The box height removes both vertical margins and half of the CleanDevice and
					// AllocateMenuItem pens, matching the extras that ReduceStore added on top of
					// the text height.
					layoutOptions.Height = height - this.InnerMargins.Top - this.InnerMargins.Bottom - topRightBorderLine - topLeftBorderLine;
					layoutOptions.ForceLongWordsWrap = this.forceLongWordsWrap;
				}

				graphics.DrawString(this.content, appearanceOptions, layoutOptions);
			}
		}

		#endregion
	}
}
