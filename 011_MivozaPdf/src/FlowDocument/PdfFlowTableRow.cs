using System;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
	/// <summary>
	/// Represents a row in PdfFlowTableContent.
	/// </summary>
	public class PdfFlowTableRow
	{
		private PdfFlowTableContent m_table;
		private PdfFlowTableCellCollection m_cells;
		private PdfBrush m_background;
		private Double m_minHeight;
		private Boolean m_enableRowSplit;

		/// <summary>
		/// Creates new empty PdfFlowTableRow.
		/// </summary>
		public PdfFlowTableRow()
		{
			m_cells = new PdfFlowTableCellCollection(this);
			// New rows may split across pages unless this is turned off.
			m_enableRowSplit = true;
		}

		/// <summary>
		/// Creates new instance of PdfFlowTableRow with cells initialized with values.
		/// </summary>
		/// <param name="cellContents">The array of values that will be initialized in PdfFlowTableCells.</param>
		public PdfFlowTableRow(params Object[] cellContents)
			:this()
		{
			if (cellContents != null)
			{
				for (Int32 i = 0; i < cellContents.Length; i++)
				{
					if (cellContents[i] != null)
						m_cells.Add(new PdfFlowTableStringCell(cellContents[i].ToString()));
				}
			}
		}

		internal Boolean ExitDrive
		{
			get
			{
				Boolean hasVisibleBorders = false;

				for (Int32 i = 0; i < m_cells.Count; i++)
				{
					// Null cells are skipped; the row reports true if any non-null cell's
					// CloneXmlFile is true.
					if (m_cells[i] != null)
						hasVisibleBorders = hasVisibleBorders || m_cells[i].CloneXmlFile;
				}

				return hasVisibleBorders;
			}
		}

		/// <summary>
		/// Gets the table in which this row belongs to
		/// </summary>
		public PdfFlowTableContent Table
		{
			get
			{
				return m_table;
			}
			internal set
			{
				m_table = value;
			}
		}

		/// <summary>
		/// Gets the cells in this row.
		/// </summary>
		public PdfFlowTableCellCollection Cells
		{
			get { return m_cells; }
		}

		/// <summary>
		/// Gets or sets the color of the row.
		/// </summary>
		public PdfBrush Background
		{
			get
			{
				return m_background;
			}
			set
			{
				m_background = value;
			}
		}

		/// <summary>
		/// Gets or sets the minimum height of the row.
		/// </summary>
		public Double MinHeight
		{
			get
			{
				// A value of 0 means the row is not set and uses the table's MinRowHeight; a value
				// set on the row takes precedence.
				if (m_minHeight > 0)
					return m_minHeight;
				else
					if (m_table != null)
						return m_table.MinRowHeight;
			
				return m_minHeight;
			}
			set
			{
				if (value < 0.0)
				{
					throw new ArgumentOutOfRangeException("MinHeight");
				}

				m_minHeight = value;
			}
		}

		/// <summary>
		/// Gets or sets wether to enable page split inside the row.
		/// </summary>
		public Boolean EnableRowSplit
		{
			get
			{
				return m_enableRowSplit;
			}
			set
			{
				m_enableRowSplit = value;
			}
		}

		internal virtual PdfFlowTableRow QuoteOptions()
		{
			PdfFlowTableRow row = new PdfFlowTableRow();

			//  fill cell collection
			for (Int32 i = 0; i < m_cells.Count; i++)
			{
				//  check if cell is not null
				if (m_cells[i] != null)
					row.Cells.Add(m_cells[i].AttachPane());
				else
					row.Cells.Add((PdfFlowTableCell)null);
			}

			//  set new row properties
			row.EnableRowSplit = m_enableRowSplit;
			// The stored field is copied rather than the property, so a row still using the table
			// default stays unset in the copy.
			row.MinHeight = m_minHeight;
			row.Background = m_background;

			//  return new row
			return row;
		}
	}
}
