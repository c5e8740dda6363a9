using System;
using System.Collections.Generic;
using System.Linq;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents a table content.
    /// </summary>
    public class PdfFlowTableContent : PdfFlowContent
    {
        // Properties.
        private PdfFlowTableColumn[] _columns;
        private PdfFlowTableRowCollection _rows;
        private double _minRowHeight;
        private PdfFlowTableCell _defaultCell;
        private PdfPen _border;

        // PDF table building related.
        private PdfFlowTableContent _headerTable;
        private double[] _columnWidths;
        private PdfFlowTableRowCollection _rowsCache;
        private double[] _rowHeights;
        private int _firstRow;
        private int _lastRow;
        private int _pageIndex;
        private int _failedLayoutCount;
        private Dictionary<PdfFlowTableCell, MergedCellInfo> _cacheMap;
        private List<byte[]> _checkMap;

        /// <summary>
        /// Initializes a <see cref="PdfFlowTableContent"/> instance with the specified column count.
        /// </summary>
        /// <param name="columnCount">Table column count.</param>
        public PdfFlowTableContent(int columnCount)
            : this()
        {
            // Check that column count is valid.
            if (columnCount <= 0)
                throw new ArgumentOutOfRangeException("columnCount");
                
            // Make columns of equal width relative to the table width.
            this._columns = new PdfFlowTableColumn[columnCount];

            for (int i=0; i < columnCount; i++)
            {
                _columns[i] = new PdfFlowTableColumn();
                // Example: 4 columns get 25 % each.
                _columns[i].Width = 100d / columnCount;
                _columns[i].WidthIsRelativeToTable = true;
            }

            // Allocate column width array.
            this._columnWidths = new double[columnCount];
            
            // Make the header table.
            this._headerTable = new PdfFlowTableContent(_columns, true);
        }

        /// <summary>
        /// Initializes a <see cref="PdfFlowTableContent"/> instance with the specified columns.
        /// </summary>
        /// <param name="columns">Columns.</param>
        public PdfFlowTableContent(PdfFlowTableColumn[] columns)
            : this(columns, false) { }

        private PdfFlowTableContent(PdfFlowTableColumn[] columns, bool isHeaderTable)
            : this()
        {
            // Check that columns parameter is valid.
            if (columns == null)
                throw new ArgumentNullException("columns");

            if (columns.Length <= 0)
                throw new ArgumentOutOfRangeException("columns.Length");

            for (int i = 0; i < columns.Length; i++)
                if (columns[i] == null)
                    throw new ArgumentNullException("columns[" + i + "]");

            // Set the columns.
            this._columns = columns;

            // Allocate column width array.
            this._columnWidths = new double[columns.Length];

            // The header table itself has no header, which stops the constructors from calling
            // each other without end.
            if (!isHeaderTable)
                this._headerTable = new PdfFlowTableContent(columns, true);
        }

        /// <summary>
        /// Make an empty instance.
        /// </summary>
        protected PdfFlowTableContent()
        {
            // Set default values.
            this._rows = new PdfFlowTableRowCollection(this);
            this._cacheMap = new Dictionary<PdfFlowTableCell, MergedCellInfo>();
            this._defaultCell = new PdfFlowTableStringCell();
            this._defaultCell.InnerMargins = new PdfFlowContentMargins(1);
            
            // Initialize the layout counters.
            _pageIndex = 0;
            _failedLayoutCount = 0;
        }

        /// <summary>
        /// Gets the table columns.
        /// </summary>
        public PdfFlowTableColumn[] Columns
        {
            get
            {
                return _columns;
            }
            internal set {
                this._columns = value;
            }
        }

        internal double[] DetachTextFile
        {
            get
            {
                return _columnWidths;
            }
        }

        /// <summary>
        /// Gets the table header rows.
        /// </summary>
        public PdfFlowTableRowCollection HeaderRows
        {
            get
            {
                return this._headerTable.Rows;
            }
        }

        /// <summary>
        /// Gets the table rows.
        /// </summary>
        public PdfFlowTableRowCollection Rows
        {
            get
            {
                return _rows;
            }
        }

        /// <summary>
        /// Gets and sets the minimum height (in points) for table rows.
        /// Row height will not be smaller than the specified value.
        /// </summary>
        public double MinRowHeight
        {
            get
            {
                return this._minRowHeight;
            }
            set
            {
                if (value < 0)
                    throw new ArgumentOutOfRangeException("MinRowHeight");

                this._minRowHeight = value;
            }
        }

        /// <summary>
        /// Gets and sets default <see cref="PdfFlowTableCell"/> instance used to make new cells.
        /// </summary>
        public PdfFlowTableCell DefaultCell
        {
            get
            {
                return this._defaultCell;
            }
            set
            {
                this._defaultCell = value;
            }
        }

        /// <summary>
        /// Gets and sets the <see cref="PdfPen"/> used to draw table borders.
        /// </summary>
        public PdfPen Border
        {
            get
            {
                return _border;
            }
            set
            {
                _border = value;
            }
        }
        
        /// <summary>
        /// Creates a new cell with default setting and given cell content.
        /// </summary>
        /// <param name="cellContent">cell content</param>
        /// <returns>A <see cref="PdfFlowTableCell"/> instance.</returns>
        public PdfFlowTableCell CreateCell(object cellContent)
        {
            // Check that default cell is not null.
            if (this._defaultCell == null)
                throw new NullReferenceException("A new cell cannot be created when DefaultCell is null.");

            // Create a new cell.
            PdfFlowTableCell cell = null;

            // Create it depending on the current default cell type.
            if (this._defaultCell is PdfFlowTableStringCell)
            {
                var defaultCell = this._defaultCell as PdfFlowTableStringCell;

                var stringCell = new PdfFlowTableStringCell();
                stringCell.Background = defaultCell.Background;
                stringCell.Color = defaultCell.Color;
                stringCell.Content = defaultCell.Content;
                stringCell.Font = defaultCell.Font;
                stringCell.HorizontalAlign = defaultCell.HorizontalAlign;
                stringCell.PublishProcess = defaultCell.PublishProcess;
                stringCell.VerticalAlign = defaultCell.VerticalAlign;
                stringCell.OrderCommand = defaultCell.OrderCommand;
                // The margins are copied into a new object so that changing one cell does not
                // change the template.
                stringCell.InnerMargins = new PdfFlowContentMargins(defaultCell.InnerMargins);
                stringCell.Multiline = defaultCell.Multiline;

                // If cellContent is not null, attempt to use it
                // as new cell content.
                if (cellContent != null)
                    stringCell.Content = cellContent.ToString();

                cell = stringCell;
            }
            else if (this._defaultCell is PdfFlowTableImageCell)
            {
                var defaultCell = this._defaultCell as PdfFlowTableImageCell;
                var imageCell = new PdfFlowTableImageCell(defaultCell);

                // If cellContent is not null, attempt to use it
                // as new cell content.
                var content = cellContent as PdfImage;
                if (content != null)
                    imageCell.Content = content;

                cell = imageCell;
            }
            else if (this._defaultCell is PdfFlowTableFormXObjectCell)
            {
                var defaultCell = this._defaultCell as PdfFlowTableFormXObjectCell;
                var formXObjectCell = new PdfFlowTableFormXObjectCell((PdfFlowTableFormXObjectCell)defaultCell);

                // If cellContent is not null, attempt to use it
                // as new cell content.
                var content = cellContent as PdfFormXObject;
                if (content != null)
                    formXObjectCell.Content = content;

                cell = formXObjectCell;
            }

            // Copy borders.
            if (this._defaultCell.Borders != null)
            {
                // The borders are copied into a new object for the same reason. If the template is
                // none of the three known cell types, cell is still null here.
                cell.Borders = new PdfFlowContentBorders(); // Make new borders.
                cell.Borders.Top = this._defaultCell.Borders.Top; // Copy border properties.
                cell.Borders.ListAspect = this._defaultCell.Borders.ListAspect;
                cell.Borders.Bottom = this._defaultCell.Borders.Bottom;
                cell.Borders.FormatCondition = this._defaultCell.Borders.FormatCondition;
                cell.Borders.Left = this._defaultCell.Borders.Left;
                cell.Borders.CloseDialog = this._defaultCell.Borders.CloseDialog;
                cell.Borders.Right = this._defaultCell.Borders.Right;
                cell.Borders.OrderContext = this._defaultCell.Borders.OrderContext;
            }

            return cell;
        }

        /// <summary>
        /// Calculates the height of the content for the specified width.
        /// </summary>
        /// <param name="width">Content width for calculation.</param>
        /// <returns>Height of the calculated content for the specified width.</returns>
        public override double GetContentHeight(double width)
        {
            // Do the calculations if the content width doesn't match the saved one.
            if (this.widthForContentHeight != width)
            {
                // Save for later use.
                this.widthForContentHeight = width;

                // Make layout variables.
                double tableWidth = 0;
                // Element 0 holds the row area, element 1 the area inside the inner margins, and
                // element 2 the full area including the outer margins. The content height is read
                // from element 2.
                var layoutBoundsSequence = new PdfVisualRectangle[] { new PdfVisualRectangle(), new PdfVisualRectangle(), new PdfVisualRectangle() };

                // Process table content.
                this.BeginLayout();

                // Perform the layout.
                this.Layout(0, 0, width, 999999999d, layoutBoundsSequence, ref tableWidth);

                // Save calculated result for later use.
                this.contentHeight = layoutBoundsSequence[2].Height;
            }

            // Return calculated content height.
            return contentHeight;
        }

        /// <summary>
        /// Divide the content to current and next content objects.
        /// </summary>
        /// <param name="availableWidth">The available width.</param>
        /// <param name="availableHeight">The remaining height.</param>
        /// <returns>A <see cref="PdfFlowContent"/> array containing the current and next content in that order.</returns>
        internal override PdfFlowContent[] Split(double availableWidth, double availableHeight)
        {
            var nextContent = new PdfFlowContent[2];

            double tableWidth = 0;
            var layoutBoundsSequence = new PdfVisualRectangle[] { new PdfVisualRectangle(), new PdfVisualRectangle(), new PdfVisualRectangle() };

            // 1. Process the table content contents.
            this.BeginLayout();

            // 2. Do a layout to find last row on layout.
            int result = this.Layout(0, 0, availableWidth, availableHeight, layoutBoundsSequence, ref tableWidth);

            // 3. Make key decisions on page ending.
            if (result == -1)
            {
                // The first row cannot fit page, so don't render it.
                nextContent[0] = null;
                nextContent[1] = this;
            }
            else if (result == 0)
            {
                // Make the current table portion.
                var currentTable = new PdfFlowTableContent(this.Columns);

                // Copy table properties which don't change between pages.
                currentTable.DefaultCell = (PdfFlowTableCell)this._defaultCell;
                currentTable.Background = this.Background;
                currentTable.Border = this._border;
                currentTable.MinRowHeight = this.MinRowHeight;

                if (this.OuterMargins != null)
                {
                    currentTable.OuterMargins = new PdfFlowContentMargins(this.OuterMargins);
                    currentTable.OuterMargins.Bottom = 0;
                }

                if (this.InnerMargins != null)
                {
                    currentTable.InnerMargins = new PdfFlowContentMargins(this.InnerMargins);
                    currentTable.InnerMargins.Bottom = 0;
                }

                // Place the current table rows to the current table.
                for (int i = 0; i <= this._lastRow; i++)
                    currentTable.Rows.Add(this._rowsCache[i].QuoteOptions());

                // Make the next table portion.
                var nextTable = new PdfFlowTableContent(this.Columns);

                // Copy table properties.
                nextTable.DefaultCell = (PdfFlowTableCell)this._defaultCell;
                nextTable.Background = this.Background;
                nextTable.Border = this._border;
                nextTable.MinRowHeight = this.MinRowHeight;

                if (this.OuterMargins != null)
                {
                    nextTable.OuterMargins = new PdfFlowContentMargins(this.OuterMargins);
                    nextTable.OuterMargins.Top = 0;
                }

                if (this.InnerMargins != null)
                {
                    nextTable.InnerMargins = new PdfFlowContentMargins(this.InnerMargins);
                    nextTable.InnerMargins.Top = 0;
                }

                // Place the next table row portion to the next table.
                for (int i = this._lastRow + 1; i < this._rowsCache.Count; i++)
                    nextTable.Rows.Add(this._rowsCache[i].QuoteOptions());
                
                // Return new tables.
                nextContent[0] = currentTable;
                nextContent[1] = nextTable;
            }
            else
            {
                // The rest of the table can fit the page, so don't attempt
                // to make new table.
                nextContent[0] = this;
                nextContent[1] = null;
            }

            // Return next content portions.
            return nextContent;
        }

        /// <summary>
        /// Prepares the current instance for layout.
        /// </summary>
        internal override void BeginLayout()
        {
            // Process content that has been added to header table.
            if (this._headerTable != null && this._headerTable.Rows.Count > 0)
            {
                this._headerTable.Background = this.Background;
                this._headerTable.Border = this._border;

                this._headerTable.BeginLayout();
            }

            // Reset pages.
            _pageIndex = 0;

            // Reset first/last row.
            _firstRow = 0;
            _lastRow = -1;

            // Make row heights array.
            _rowHeights = new double[_rows.Count];

            // Initialize row heights array with minimum heights.
            for (int i = 0; i < _rowHeights.Length; i++)
                _rowHeights[i] = _rows[i].MinHeight;

            // Cache the table rows.
            _rowsCache = new PdfFlowTableRowCollection(this);
            for (int i=0; i < _rows.Count; i++)
            {
                _rowsCache.Add(_rows[i]);
            }

            // Build the map of merged cells.
            this.BuildMergedCellMap();
        }

        /// <summary>
        /// Divides the table to portions and does a layout on current instance.
        /// </summary>
        /// <param name="leftMargin">Left staring position for layout.</param>
        /// <param name="topMargin">Top staring position for layout.</param>
        /// <param name="tableWidth">The available width for layout.</param>
        /// <param name="availableHeight">Available height for layout.</param>
        /// <param name="layoutBoundsSequence">An array of three <see cref="PdfVisualRectangle"/> instances where layout bounds are returned.</param>
        /// <param name="tableHeight">Table height after layout.</param>
        /// <returns>A zero value indicates that rows remain to be placed on a next page.
        /// A value of one indicates that all remaining rows have been placed.
        /// A value of -1 indicates that no row could be fitted in the available space.</returns>
        internal override int Layout(double leftMargin, double topMargin, double tableWidth, double availableHeight,
                        PdfVisualRectangle[] layoutBoundsSequence, ref double tableHeight)
        {
            double headerTableHeight = 0;
            double remainingHeight = availableHeight;

            // Place the header table if not null.
            if (_headerTable != null && _headerTable.Rows.Count > 0)
            {
                _headerTable.BeginLayout();

                _headerTable.OuterMargins = new PdfFlowContentMargins(this.OuterMargins);
                _headerTable.OuterMargins.Bottom = 0;
                _headerTable.InnerMargins = new PdfFlowContentMargins(this.InnerMargins);
                _headerTable.InnerMargins.Bottom = 0;

                // After the first page the repeated header gets no top margin, matching the table
                // portion that continues below it.
                if (this._pageIndex > 0)
                {
                    _headerTable.OuterMargins.Top = 0;
                    _headerTable.InnerMargins.Top = 0;
                }

                // Do a layout on header table.
                _headerTable.Layout(leftMargin, topMargin, tableWidth, availableHeight, layoutBoundsSequence, ref tableHeight);
                // The header is laid out first, and its height is taken out of the space left for
                // the body rows.
                remainingHeight = availableHeight - layoutBoundsSequence[2].Height;

                headerTableHeight = layoutBoundsSequence[2].Height;
            }

            // Exclude rows which have been allocated in earlier layout operations.
            this._firstRow = _lastRow + 1;

            // Calculate width excluding the outer margins.
            double tableContentWidth = tableWidth - (this.OuterMargins.Left + this.OuterMargins.Right);

            // Calculate width excluding the inner margins.
            double rowsWidth = tableContentWidth - (this.InnerMargins.Left + this.InnerMargins.Right);

            // 1. Calculate column widths.
            double allocatedWidth = CalculateColumnWidths(rowsWidth);

            // 2. Calculate rows heights.
            CalculateRowHeights(remainingHeight);


            // 3. Perform the layout.
            double rowsHeight = this.OuterMargins.Top + this.InnerMargins.Top;

            // Clear off the table top margin
            // if we are past the first table fragment.
            if (_pageIndex > 0 || (_headerTable != null && _headerTable.Rows.Count > 0))
                rowsHeight = 0;

            // Layout

            int i = 0;
            double currentRowHeight = 0;

            for (i = this._firstRow; i < this._rowsCache.Count; i++)
            {
                currentRowHeight = _rowHeights[i];

                // The table row doesn't fit page.
                if (rowsHeight + currentRowHeight > remainingHeight)
                {
                    // A first row that does not fit, and cannot be split, throws only on a later
                    // page or after more than two failed attempts in a row. Before that, -1 is
                    // returned so the caller can retry with fresh space.
                    if (i == this._firstRow)
                        if (!(_rowsCache[i].ExitDrive && _rowsCache[i].EnableRowSplit))
                            if (this._pageIndex > 0 || _failedLayoutCount > 2) // The first row cannot be fitted, therefore exception must be thrown.
                                throw new PdfInvalidFlowLayoutException("Table layout cannot be performed because a row cannot be fitted in the available space.");

                    bool rowsSplit = false;

                    // Check if the row can allow splitting.
                    double availableRowHeight = remainingHeight - rowsHeight;
                    // Splitting is attempted only when the space left is larger than the row's
                    // minimum height.
                    if (availableRowHeight > this._rowsCache[i].MinHeight && this._rowsCache[i].EnableRowSplit)
                    {
                        // Split the row with the remaining available height.
                        PdfFlowTableRow[] splitResult = SortComponent(_rowsCache[i], availableRowHeight); // Attempt to split row.

                        if (splitResult[0] != null) // If the split is complete,
                        {
                            // The fragment that stays on this page takes exactly the remaining
                            // height. The next fragment starts at height 0 until
                            // CalculateRowHeights runs on the next layout pass.
                            _rowHeights[i] = availableRowHeight; // Update the height of the current row fragment.

                            // Place the next row fragment after the current row.
                            this.DuplicateCheckMapRow(i); // Make duplicate rows.
                            this.InsertRowHeight(i + 1, 0); // Extend row heights by one slot after the current row.
                            
                            _rowsCache[i] = splitResult[0];
                            _rowsCache.Insert(i + 1, splitResult[1]);

                            // Update the current row height to indicate
                            // that the height of the row has reached the
                            // available height.
                            rowsHeight = remainingHeight;

                            // Note, the current fragment is left in _rowsCache[i].

                            // Rows have been split.
                            rowsSplit = true;

                            // Move to the next row.
                            ++i;
                        }
                    }

                    // Update row/cell span if needed.
                    // Do this after the row splitting.
                    this.SplitMergedCells(i - 1, rowsSplit);

                    // Force exit layout loop.
                    break;
                }
                else
                    // The row is fitted in current page.
                    rowsHeight += currentRowHeight;
            }

            rowsHeight += headerTableHeight;

            // The first fit check failed, so we haven't fitted
            // any table rows in the current page.
            if (i == 0)
            {
                ++_failedLayoutCount;
                return -1;
            }

            // Set the bounds of content that has been fit in the current page.
            layoutBoundsSequence[0].Left = leftMargin + this.OuterMargins.Left + this.InnerMargins.Left;
            layoutBoundsSequence[0].Top = topMargin;
            layoutBoundsSequence[0].Width = allocatedWidth;
            layoutBoundsSequence[0].Height = rowsHeight;

            // Only the first fragment is moved down past the top margins. Continued fragments
            // start right at topMargin.
            if (_pageIndex == 0)
            {
                layoutBoundsSequence[0].Top += this.OuterMargins.Top + this.InnerMargins.Top;
                layoutBoundsSequence[0].Height -= this.OuterMargins.Top + this.InnerMargins.Top;
            }

            layoutBoundsSequence[1].Left = leftMargin + this.OuterMargins.Left;
            layoutBoundsSequence[1].Top = topMargin;
            layoutBoundsSequence[1].Width = allocatedWidth + this.InnerMargins.Left + this.InnerMargins.Right;
            layoutBoundsSequence[1].Height = rowsHeight;

            if (_pageIndex == 0)
            {
                layoutBoundsSequence[1].Top += this.OuterMargins.Top;
                layoutBoundsSequence[1].Height -= this.OuterMargins.Top;
            }

            layoutBoundsSequence[2].Left = leftMargin;
            layoutBoundsSequence[2].Top = topMargin;
            layoutBoundsSequence[2].Width = allocatedWidth + this.InnerMargins.Left + this.InnerMargins.Right + this.OuterMargins.Left + this.OuterMargins.Right;
            layoutBoundsSequence[2].Height = rowsHeight;

            // Return the final
            // rendered table height.
            tableHeight = rowsHeight;

            // Increase the page index count.
            _pageIndex++;
            _failedLayoutCount = 0;

            // Save the last row placed on the current page.
            _lastRow = i - 1;

            // Check if there are rows left to process.
            if (i >= _rowsCache.Count)
            {
                // Add bottom margin space.
                layoutBoundsSequence[1].Height += this.InnerMargins.Bottom;
                if (layoutBoundsSequence[1].Height > availableHeight)
                    layoutBoundsSequence[1].Height = availableHeight;

                layoutBoundsSequence[2].Height += this.InnerMargins.Bottom + this.OuterMargins.Bottom;
                if (layoutBoundsSequence[2].Height > availableHeight)
                    layoutBoundsSequence[2].Height = availableHeight;

                // Update table height.
                tableHeight = layoutBoundsSequence[2].Height;

                // All rows have been rendered.
                return 1;
            }
            else
                // Parts of the table is remaining to be rendered
                return 0;
        }

        /// <summary>
        /// Performs the visual output of the current table on specified graphics.
        /// </summary>
        /// <param name="graphics">Graphics to perform the output on.</param>
        /// <param name="x">Horizontal position.</param>
        /// <param name="y">Vertical position.</param>
        /// <param name="width">Content width.</param>
        /// <param name="height">Content height.</param>
        /// <param name="layoutBounds">An array of three <see cref="PdfVisualRectangle"/> elements which hold the bounds of the layout returned from previous operations.</param>
        internal override void Draw(PdfGraphics graphics, double x, double y, double width, double height, PdfVisualRectangle[] layoutBounds)
        {
            // Draw the background if it is set first.
            if (this.Background != null)
                graphics.DrawRectangle(this.Background, layoutBounds[1].Left, layoutBounds[1].Top, layoutBounds[1].Width,
                    layoutBounds[1].Height);

            // Do the visual presentation for header table (if it exists).
            double headerHeight = 0;

            // The header is drawn first, and the body starts below the header's height with the
            // header's own margins taken out.
            if (this._headerTable != null && this._headerTable.Rows.Count > 0)
            {
                this._headerTable.Draw(graphics, x, y, width, height, layoutBounds);
                headerHeight = this._headerTable.ResolveBookmark(width);
                headerHeight -= this._headerTable.OuterMargins.Top + this._headerTable.OuterMargins.Bottom +
                                this._headerTable.InnerMargins.Top + this._headerTable.InnerMargins.Bottom;
            }

            // Cell bounds and text location.
            PdfFlowTableCell cell = null;
            double left = layoutBounds[0].Left;
            double top = layoutBounds[0].Top + headerHeight;
            double rowHeight = 0;

            // Navigate each row.
            for (int row = _firstRow; row <= _lastRow; row++)
            {
                // Get the row left location.
                left = layoutBounds[0].Left;
                rowHeight = _rowHeights[row];

                // Navigate each column for content.
                for (int column = 0; column < _columns.Length; column++)
                {
                    cell = this.GetCell(row, column);

                    // Draw the cell content if it exists.
                    if (cell != null)
                    {
                        double cachedCellWidth = _columnWidths[column];
                        double cachedCellHeight = rowHeight;

                        // Merged cells are drawn using the width and height from their merged
                        // entry, not the single column and row size.
                        if (this._cacheMap.ContainsKey(cell))
                        {
                            var cacheEntry = this._cacheMap[cell];

                            cachedCellWidth = cacheEntry.Width;
                            cachedCellHeight = cacheEntry.Height;
                        }

                        // Draw the cell.
                        cell.EditSelection(graphics, column, left, top, cachedCellWidth, cachedCellHeight); // Draw it.
                    }

                    // Increment cell left value.
                    left += _columnWidths[column];
                }

                // Increment top.
                top += rowHeight;
            }
        }

        private void BuildMergedCellMap()
        {
            // Reset the cache.
            _cacheMap.Clear();

            // Make visited status array.
            _checkMap = new List<byte[]>();

            // Initialize visited status array.
            for (int i = 0; i < _rows.Count; i++)
                _checkMap.Add(new byte[this._columns.Length]);

            // Break down used cell "blocks".

            int i2, y, xEnd, yEnd, yIndex, validYIndex;
            PdfFlowTableRow row;
            PdfFlowTableCell cell;
            // The flag is never cleared inside the loops. Once any block overlaps cells that are
            // already in use, no later merged cell in the table is added to the map.
            bool clobbered = false;

            // Go though each row.
            for (i2 = 0; i2 < _rows.Count; i2++)
            {
                row = _rows[i2];

                // Go though cells in each row.
                for (int x = 0; x < row.Cells.Count; x++) // x is column index.
                {
                    // If a valid cell.
                    cell = row.Cells[x];

                    // Only process cells that have row or column span greater than one.
                    if (cell.ColSpan > 1 || cell.RowSpan > 1)
                    {
                        // Find the y index from actual cell collection.
                        // The indexes in row cell collection
                        // aren't necessarily the same as indexes
                        // in the current table instance because
                        // rows can contain less cells.
                        // It is also important to remember,
                        // that some columns may be merged in
                        // a single row.
                        yIndex = -1;
                        validYIndex = -1; // Valid y index.
                        for (y = 0; y < this._columns.Length; y++)
                        {
                            // Check if column that is currently not visited.
                            if (_checkMap[i2][y] != 1)
                            {
                                // Always increment yIndex for
                                // a column that is not visited.
                                yIndex++;

                                // Check if indexes match,
                                // which will indicate that
                                // we have found the relative
                                // column index which is not
                                // visited.
                                if (yIndex == x)
                                {
                                    validYIndex = y;
                                    break;
                                }
                            }
                        }

                        if (validYIndex >= 0)
                        {
                            // Allocate ending row/column indexes.
                            xEnd = System.Math.Min(this._rows.Count, i2 + (int)cell.RowSpan);
                            yEnd = System.Math.Min(this._columns.Length, validYIndex + (int)cell.ColSpan);

                            // Check that the current cell "block" does not
                            // "clobber" visited cells.
                            if ((xEnd - i2 > 1) || (yEnd - validYIndex > 1))
                            {
                                // Check for visited cell blocks.
                                for (y = validYIndex; y < yEnd && !clobbered; y++)
                                    for (int x2 = i2; x2 < xEnd && !clobbered; x2++)
                                        clobbered = _checkMap[x2][y] != 0;

                                // If no clobbering, then proceed on marking the cell.
                                if (!clobbered)
                                {
                                    // Mark the alternate cells as visited.
                                    for (int x2 = i2; x2 < xEnd; x2++)
                                        for (y = validYIndex; y < yEnd; y++)
                                            _checkMap[x2][y] = 1;

                                    // Mark the current cell to be the actual cell.
                                    _checkMap[i2][validYIndex] = 2;

                                    // Add cell to map.
                                    MergedCellInfo cacheEntry = new MergedCellInfo();
                                    cacheEntry.Cell = cell;
                                    cacheEntry.RowIndex = i2;
                                    cacheEntry.ColumnIndex = validYIndex;
                                    cacheEntry.RowCount = xEnd - i2;
                                    cacheEntry.ColumnCount = yEnd - validYIndex;

                                    this._cacheMap[cell] = cacheEntry;
                                }
                            }
                        }
                    }
                }
            }
        }

        private double CalculateColumnWidths(double tableWidth)
        {
            // The calculated sum for column widths.
            double calculatedColumnWidthsSum = 0;

            // The number of columns with dynamic width.
            double noWidthColumnCount = 0;

            // First calculate column widths without relative table width.
            for (int x = 0; x < this._columns.Length; x++)
            {
                if (!_columns[x].WidthIsRelativeToTable)
                {
                    _columnWidths[x] = _columns[x].Width;
                    calculatedColumnWidthsSum += _columnWidths[x];
                }

                // Track dynamic columns.
                if (_columns[x].Width == 0)
                    ++noWidthColumnCount;
            }

            // Check that fixed size columns can fit in the the new table width.
            // These columns may not be relative to current table size.
            if (calculatedColumnWidthsSum > tableWidth)
                throw new PdfInvalidFlowLayoutException("Table layout cannot be performed because the column widths are larger than table width.");

            // Allocate the desired width for the table.
            double desiredTableWidth = calculatedColumnWidthsSum;

            // Now calculate relative (%) column widths.
            for (int x = 0; x < this._columns.Length; x++)
            {
                if (this._columns[x].WidthIsRelativeToTable)
                {
                    // Relative widths are percentages of the width available to the rows. Example:
                    // 25 of 400 points is 100 points.
                    this._columnWidths[x] = ((tableWidth) * this._columns[x].Width / 100);
                    desiredTableWidth += this._columnWidths[x];
                }
            }

            // Check that relative (%) column widths can fit in the given table width.
            if (desiredTableWidth - tableWidth > 0.1)
                throw new PdfInvalidFlowLayoutException("Table layout cannot be performed because the column widths are larger than table width.");

            // Fit columns that have 0 width.
            if (noWidthColumnCount > 0)
            {
                // Calculate mean column width.
                double meanColumnWidth = (tableWidth - desiredTableWidth) / noWidthColumnCount;

                // Allocate.
                for (int i = 0; i < this._columns.Length; i++)
                    if (this._columns[i].Width == 0)
                        this._columnWidths[i] = meanColumnWidth;
            }

            return desiredTableWidth;
        }

        private void CalculateRowHeights(double tableHeight)
        {
            int x, y;
            MergedCellInfo mergedCell = null;

            // First, initialize all row heights to
            // minimum heights.
            for (x = this._firstRow; x < this._rowsCache.Count; x++)
                _rowHeights[x] = _rowsCache[x].MinHeight;


            // Go though each row and each cell to
            // calculate row heights.
            for (x = this._firstRow; x < this._rowsCache.Count; x++)
            {
                double cellHeight = _rowHeights[x];
                for (y = 0; y < this._columns.Length; y++)
                {
                    // Get current cell and do the following:
                    // 1. Find out the width of the cell.
                    // 2. If it has merged columns, calculate combined width.
                    // 3. Calculate the cell height for that width.


                    // Get the current cell for work.
                    PdfFlowTableCell cell = GetCell(x, y);

                    if (cell != null)
                    {
                        double currentCellHeight = 0;

                        //Aquire cell width.

                        double cellWidth = 0;
                        // A cell that spans columns is measured at the combined width of those
                        // columns, clipped to the table edge.
                        int sumColumnIndex = System.Math.Min(y + (int)cell.ColSpan, this._columns.Length);

                        for (int i = y; i < sumColumnIndex; i++)
                            cellWidth += _columnWidths[i];

                        // Get the actual cell height
                        // for current cell.
                        currentCellHeight = cell.ReduceStore(cellWidth);


                        // Check if cell exists in the cache.
                        if (this._cacheMap.ContainsKey(cell))
                        {
                            mergedCell = this._cacheMap[cell];
                            mergedCell.Width = cellWidth;
                            mergedCell.Height = 0;

                            int sumRowIndex2 = System.Math.Min(x + (int)cell.RowSpan, this._rowsCache.Count);

                            for (int i = x; i < sumRowIndex2; i++)
                                mergedCell.Height += _rowHeights[i];


                            if (mergedCell.Height < currentCellHeight)
                                mergedCell.Height = currentCellHeight;

                            // A cell that spans several rows does not enlarge its first row. Its
                            // height is kept in the merged entry and spread out below.
                            if (mergedCell.RowCount > 1)
                                currentCellHeight = 0;
                        }

                        // Max row height.
                        if (currentCellHeight > cellHeight)
                            cellHeight = currentCellHeight;
                    }
                }

                // Update row height array value.
                if (cellHeight > _rowHeights[x])
                    _rowHeights[x] = cellHeight;
            }

            // Finally, calculate the heights of rows
            // with merged cells.

            double sumValue = 0;
            // When a merged cell needs more height than its rows add up to, the difference goes to
            // its last row. Example: it needs 50 over rows of 20 + 20, so the last row becomes 30.
            foreach (KeyValuePair<PdfFlowTableCell, MergedCellInfo> kvp in this._cacheMap)
            {
                mergedCell = kvp.Value;
                sumValue = 0;

                // Calculate row height sum for current fragment.
                for (x = mergedCell.RowIndex; x < mergedCell.RowIndex + mergedCell.RowCount; x++)
                    sumValue += _rowHeights[x];

                // Do height positioning if needed.
                if (mergedCell.Height < sumValue)
                {
                    mergedCell.Height = sumValue;
                }
                else
                    // Update last row to cover the remaining height delta.
                    _rowHeights[mergedCell.RowIndex + mergedCell.RowCount - 1] += mergedCell.Height - sumValue;
            }
        }

        /// <summary>
        /// Returns a new array one slot longer with the given height at start. Example: [10, 20,
        /// 30] with start 1 and height 0 becomes [10, 0, 20, 30].
        /// </summary>
        private void InsertRowHeight(int start, double height)
        {
            double[] heightSaveArray = new double[this._rowHeights.Length + 1];

            // Save the row height before the segment split.
            Array.Copy(_rowHeights, 0, heightSaveArray, 0, start);

            // Save the row height after the segment split.
            Array.Copy(_rowHeights, start, heightSaveArray, start + 1, this._rowHeights.Length - start);

            // Save the row height for the split segment.
            heightSaveArray[start] = height;

            // Update row heights array.
            this._rowHeights = heightSaveArray;
        }

        /// <summary>
        /// Inserts a copy of the check map row after the given row, so the fragment row inserted by
        /// a row split keeps the same merge pattern and index alignment with _rowsCache.
        /// </summary>
        private void DuplicateCheckMapRow(int row)
        {
            byte[] backup = new byte[this._columns.Length];

            Array.Copy(this._checkMap[row], backup, backup.Length);
            this._checkMap.Insert(row + 1, backup);
        }

        /// <summary>
        /// In the next row's check map, each run of covered (1) cells that follows a normal cell or
        /// the start of the row gets its first cell turned into a block start (2), because the
        /// continued fragment is placed there. A run that already begins with a 2 is left as it is.
        /// </summary>
        private void MarkContinuedCells(int row)
        {
            // Get the array to modify.
            byte[] current = this._checkMap[row + 1];

            bool previousState = true;

            for (int i = 0; i < current.Length; i++)
            {
                if (current[i] == 2)
                    previousState = false;

                if (current[i] == 1)
                {
                    if (previousState)
                    {
                        current[i] = 2;
                        previousState = false;
                    }
                }

                if (current[i] == 0)
                    previousState = true;
            }
        }

        private class MergedCellInfo
        {
            internal PdfFlowTableCell Cell;
            internal int RowIndex;
            internal int ColumnIndex;
            internal int RowCount;
            internal int ColumnCount;

            internal double Width;
            internal double Height;
        }

        private class ColumnIndexComparer : IComparer<MergedCellInfo>
        {
            public int Compare(MergedCellInfo x, MergedCellInfo y)
            {
                if (x.ColumnIndex < y.ColumnIndex)
                    return -1;
                if (x.ColumnIndex > y.ColumnIndex)
                    return 1;
                return 0;
            }            
        }

        private void SplitMergedCells(int rowIndex, bool newRowHasBeedAdded)
        {
            int x, y, z;

            var processed = new Dictionary<PdfFlowTableCell, MergedCellInfo>();
            var unprocessed = new List<MergedCellInfo>();

            MergedCellInfo cacheEntry;

            foreach (KeyValuePair<PdfFlowTableCell, MergedCellInfo> kvp in this._cacheMap)
            {
                cacheEntry = kvp.Value;

                // A merged cell whose span covers the break row is split unless the break row is
                // its last row and no fragment row was inserted; in that case the whole block fits
                // on this page and the entry is kept as is.
                if (cacheEntry.RowIndex <= rowIndex && rowIndex < cacheEntry.RowIndex + cacheEntry.RowCount)
                {
                    if (rowIndex == cacheEntry.RowIndex + cacheEntry.RowCount - 1 && newRowHasBeedAdded == false)
                        processed[kvp.Key] = kvp.Value;
                    else
                        unprocessed.Add(cacheEntry);
                }
                else
                {
                    // Blocks that start below the break move down by one row when a fragment row
                    // was inserted, so their RowIndex keeps matching _rowsCache.
                    if (cacheEntry.RowIndex > rowIndex)
                        if (newRowHasBeedAdded)
                            cacheEntry.RowIndex++;

                    processed[kvp.Key] = kvp.Value;
                }
            }

            // Re-Sort the unprocessed (in column order).
            unprocessed.Sort(new ColumnIndexComparer());

            MergedCellInfo cell;
            for (x = 0; x < unprocessed.Count; x++)
            {
                cell = unprocessed[x];

                if (cell.RowIndex <= rowIndex && rowIndex < cell.RowIndex + cell.RowCount)
                {
                    // Check row span.
                    double cellHeight = 0;
                    // The height given to the first fragment is the sum of the row heights from
                    // the block's first row through the break row, so it ends exactly at the page
                    // break.
                    for (y = cell.RowIndex; y <= rowIndex; y++)
                        cellHeight += _rowHeights[y];

                    PdfFlowTableCell[] splitResult = cell.Cell.FormatClient(cell.Width, cellHeight);
                    // When the cell cannot be split at that height, a fragment from
                    // DisposeActivator takes the first slot so that cache1 always holds a cell.
                    if (splitResult[0] == null)
                        splitResult[0] = cell.Cell.DisposeActivator();

                    MergedCellInfo cache1 = new MergedCellInfo();
                    cache1.Cell = splitResult[0];
                    cache1.ColumnIndex = cell.ColumnIndex;
                    cache1.ColumnCount = cell.ColumnCount;
                    cache1.RowIndex = cell.RowIndex;
                    // Example: a block starting at row 3 with RowCount 4, broken at row 4, keeps
                    // rows 3 and 4 (RowCount 2) on this page and leaves 2 rows, or 3 if a fragment
                    // row was inserted, for the second part.
                    cache1.RowCount = rowIndex - cell.RowIndex + 1;
                    cache1.Width = cell.Width;
                    cache1.Height = cellHeight;
                    cache1.Cell.ColSpan = (uint)cache1.ColumnCount;
                    cache1.Cell.RowSpan = (uint)cache1.RowCount;

                    MergedCellInfo cache2 = new MergedCellInfo();
                    cache2.Cell = splitResult[1];
                    cache2.ColumnIndex = cell.ColumnIndex;
                    cache2.ColumnCount = cell.ColumnCount;
                    cache2.RowIndex = rowIndex + 1;
                    cache2.RowCount = cell.RowCount - cache1.RowCount;
                    if (newRowHasBeedAdded)
                        cache2.RowCount++;
                    cache2.Width = cell.Width;
                    // The second part takes whatever merged height is left after the first part,
                    // so the two heights add up to the original merged height.
                    cache2.Height = cell.Height - cellHeight;
                    cache2.Cell.ColSpan = (uint)cache2.ColumnCount;
                    cache2.Cell.RowSpan = (uint)cache2.RowCount;

                    // Both fragments are keyed by their new cell objects. The original cell is not
                    // copied into processed, so it drops out of the map.
                    processed[splitResult[0]] = cache1;
                    processed[splitResult[1]] = cache2;

                    // Mark the cells continued in the next row.
                    this.MarkContinuedCells(rowIndex);

                    // Get the array of the next row.
                    byte[] current = this._checkMap[rowIndex + 1];

                    // Go though selection row portion.
                    int ignoreCount = -1; // Ignore set to minus one to counter the offset between counters.
                    // In the next row's check map, value 2 marks where a block starts. The x-th
                    // such start (counting from zero) is the slot for the x-th unprocessed block
                    // in column order, which is why unprocessed was sorted by column first.
                    int inclusionMask = 0; // Count columns which must be included.
                    for (y = 0; y < current.Length; y++)
                    {
                        // Process when actual cell is found.
                        if (current[y] == 2)
                        {
                            ignoreCount++;

                            inclusionMask++;
                            if (x == inclusionMask - 1)
                            {
                                // Null cells pad the next row until the insert index is within
                                // range, because Insert needs an index no greater than Count.
                                while (ignoreCount > this._rowsCache[rowIndex + 1].Cells.Count)
                                    this._rowsCache[rowIndex + 1].Cells.Add(null);

                                this._rowsCache[rowIndex + 1].Cells.Insert(ignoreCount, cache2.Cell);
                            }
                        }

                        if (current[y] == 0)
                            ignoreCount++;
                    }

                    // When the block started on the break row itself, the cell is replaced in
                    // place. Otherwise the row where it started is copied with QuoteOptions and
                    // the copy takes the fragment, so the row in _rows is left unchanged.
                    if (cell.RowIndex == rowIndex)
                    {
                        // Replace the cell in current row.
                        z = this._rowsCache[rowIndex].Cells.IndexOf(cell.Cell);
                        this._rowsCache[rowIndex].Cells[z] = cache1.Cell;
                    }
                    else
                    {

                        // Replace the cell in the original row.
                        PdfFlowTableRow row2 = this._rowsCache[cell.RowIndex].QuoteOptions();
                        int x2 = this._rowsCache[cell.RowIndex].Cells.IndexOf(cell.Cell);
                        this._rowsCache[cell.RowIndex] = row2;
                        row2.Cells[x2] = cache1.Cell;
                    }
                }
            }

            // The rebuilt map takes the place of the old one, so GetCell and CalculateRowHeights
            // see the split spans from now on.
            this._cacheMap = processed;
        }

        private PdfFlowTableCell GetCell(int rowIndex, int xIndex)
        {
            PdfFlowTableCell c = null;
            int x;

            // If the position falls inside any merged block, only the block's top-left position
            // returns the merged cell. Every other position it covers returns null, so covered
            // positions are never drawn twice.
            foreach (KeyValuePair<PdfFlowTableCell, MergedCellInfo> kvp in this._cacheMap)
                if (rowIndex >= kvp.Value.RowIndex &&
                    rowIndex < kvp.Value.RowIndex + kvp.Value.RowCount)
                    if (xIndex >= kvp.Value.ColumnIndex &&
                        xIndex < kvp.Value.ColumnIndex + kvp.Value.ColumnCount)
                        if (rowIndex == kvp.Value.RowIndex &&
                            xIndex == kvp.Value.ColumnIndex)
                            return kvp.Key;
                        else
                            return null;

            // Return normal cell if merged range is not found.
            if (rowIndex >= this._rowsCache.Count || xIndex >= this._columns.Length)
                return null;

            // We are forced to do this, because the cell collection may not exactly
            // match the selected x index, because columns might be merged in this row.
            x = -1;
            // Cells in a row collection skip positions covered by merged blocks (1), so the
            // collection index is the count of uncovered columns up to and including xIndex, minus
            // one. Block starts (2) still count because they hold a cell.
            for (int i = 0; i <= xIndex; i++)
            {
                if (this._checkMap[rowIndex][i] != 1)
                    x++;
            }

            if (x >= 0 && x < this._rowsCache[rowIndex].Cells.Count)
                c = this._rowsCache[rowIndex].Cells[x];
            else
                c = null;

            return c;
        }

        internal int RegisterDialog(PdfFlowTableCell cell)
        {
            int index = -1;
            int rowIndex = this._rowsCache.IndexOf(cell.Row);
            int cellIndex = cell.Row.Cells.IndexOf(cell);

            for (int i = 0; i < this._columns.Length; i++)
            {
                // Counts only block starts (2) and normal cells (0), matching the way GetCell maps
                // collection indexes to columns. The result is -1 when the cell's collection index
                // is never reached.
                if (this._checkMap[rowIndex][i] == 2 || this._checkMap[rowIndex][i] == 0) // Check for actual (2) and normal (0) cells.
                    index++;

                if (index == cellIndex)
                    break;
            }

            if (index != cellIndex)
                index = -1;

            return index;
        }

        internal PdfFlowTableRow[] SortComponent(PdfFlowTableRow row, double availableHeight)
        {
            PdfFlowTableRow row1 = new PdfFlowTableRow();
            PdfFlowTableRow row2 = new PdfFlowTableRow();

            row1.Background = row2.Background = row.Background;

            int rowIndex = row.Table._rowsCache.IndexOf(row);
            bool splittingHasOccuredSuccessfuly = false;

            PdfFlowTableCell[] splitResult = null;

            for (int i = 0; i < this._columns.Length; i++)
            {
                PdfFlowTableCell tempCell = GetCell(rowIndex, i);

                if (tempCell != null)
                {
                    MergedCellInfo info = null;
                    double cellWidth = this._columnWidths[i];

                    if (this._cacheMap.ContainsKey(tempCell))
                    {
                        info = this._cacheMap[tempCell];
                        cellWidth = info.Width;
                    }

                    int cellIndex = this._rowsCache[rowIndex].Cells.IndexOf(tempCell);

                    // Do the splitting only if a valid cell found and cell is not merged.
                    if (row.Cells[cellIndex] != null && info == null)
                        splitResult = row.Cells[cellIndex].FormatClient(cellWidth, availableHeight);
                    else
                        splitResult = new PdfFlowTableCell[2];

                    // Remove bottom border because the cell is partitioned.
                    if (splitResult[0] != null)
                        if (splitResult[0].Borders != null)
                            if (splitResult[0].Borders.Bottom != null)
                            {
                                splitResult[0].Borders.Bottom = null;
                                splitResult[0].Borders.FormatCondition = false;
                            }

                    // Remove top border because the cell is partitioned.
                    if (splitResult[1] != null)
                        if (splitResult[1].Borders != null)
                            if (splitResult[1].Borders.Top != null)
                            {
                                splitResult[1].Borders.Top = null;
                                splitResult[1].Borders.ListAspect = false;
                            }

                    // Check that the split result is usable.
                    if (splitResult[0] != null)
                        splittingHasOccuredSuccessfuly = splittingHasOccuredSuccessfuly || !splitResult[0].ListImage;

                    // Use original cell for merged cells.
                    if (info != null)
                        splitResult[0] = info.Cell;

                    // Add first table row part.
                    row1.Cells.Add(splitResult[0]);

                    // In merged cells, the cell spans rows, so the second (row) part contains no cells.
                    if (info == null)
                        row2.Cells.Add(splitResult[1]);
                }
            }

            // Return the new table row split results.
            PdfFlowTableRow[] results = new PdfFlowTableRow[2];

            if (splittingHasOccuredSuccessfuly)
            {
                // Handle the splitting (when fragments can be utilized).
                results[0] = row1;
                results[1] = row2;
            }
            else
            {
                // Splitting hasn't resulted in usable fragments, re-do the table structure.
                results[0] = null;
                results[1] = row;

                // The cells' Row references are pointed back at the original row, because building
                // the fragments may have set them to the new rows.
                for (int i = 0; i < row.Cells.Count; i++)
                    if (row.Cells[i] != null)
                        row.Cells[i].Row = row;
            }

            return results;
        }
    }
}
