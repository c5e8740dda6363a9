using System;
using Mivoza.Pdf.Graphics;
using System.Collections.ObjectModel;

namespace Mivoza.Pdf.FlowDocument
{
	/// <summary>
	/// Represents a collection of rows in a flow table
	/// </summary>
	public class PdfFlowTableRowCollection : Collection<PdfFlowTableRow>
	{
		PdfFlowTableContent m_table;

		//  prevent user from creating instance
		internal PdfFlowTableRowCollection(PdfFlowTableContent table)
		{
			m_table = table;
		}

		/// <summary>
		/// Inserts a PdfFlowTableRow in the collection.
		/// </summary>
		/// <param name="index">The index where to insert the item.</param>
		/// <param name="newItem">The PdfFlowTableRow to insert.</param>
		protected override void InsertItem(Int32 index, PdfFlowTableRow newItem)
		{
			// Rows added or replaced get attached to this table, which gives them the table's
			// MinRowHeight fallback.
			newItem.Table = m_table;
			base.InsertItem(index, newItem);
		}

		/// <summary>
		/// Sets the PdfFlowTableRow at the specified index
		/// </summary>
		/// <param name="index">The index where to set the item.</param>
		/// <param name="newItem">The new item to set.</param>
		protected override void SetItem(Int32 index, PdfFlowTableRow newItem)
		{
			newItem.Table = m_table;
			base.SetItem(index, newItem);
		}

		/// <summary>
		/// Removes the PdfFlowTableRow at the specified index
		/// </summary>
		/// <param name="index">The index of the PdfFlowTableRow to remove.</param>
		protected override void RemoveItem(Int32 index)
		{
			// A removed row is detached so it no longer uses this table's settings.
			this[index].Table = null;
			base.RemoveItem(index);
		}

		/// <summary>
		/// Clears all items from this collection
		/// </summary>
		protected override void ClearItems()
		{
			// Unlike RemoveItem, clearing does not reset the rows' Table property.
			base.ClearItems();
		}


		/// <summary>
		/// Adds new empty PdfFlowTableRow to this collection
		/// </summary>
		/// <returns>Returns the newly added PdfFlowTableRow object.</returns>
		public PdfFlowTableRow Add()
		{
			PdfFlowTableRow row = new PdfFlowTableRow();
			// Table is set here and set again by InsertItem when the row is added.
			row.Table = m_table;
			Add(row);
			return row;
		}


		/// <summary>
		/// Adds a PdfFlowTableRow object with cells initialized with values to this collection.
		/// </summary>
		/// <param name="cellContents">The values that will be initialized in PdfFlowTableCells.</param>
		/// <returns>Returns the newly added PdfFlowTableRow object.</returns>
		public PdfFlowTableRow AddRowWithCells(params Object[] cellContents)
		{
			PdfFlowTableRow row = Add();

			if (cellContents != null)
			{
				// The default cell's type decides which values go through CreateCell; all other
				// values get a cell of the matching type built here.
				Boolean defaultCellStringType = m_table.DefaultCell is PdfFlowTableStringCell;
				Boolean defaultCellImageType = m_table.DefaultCell is PdfFlowTableImageCell;
				Boolean defaultCellXObjType = m_table.DefaultCell is PdfFlowTableFormXObjectCell;


				for (Int32 i = 0; i < cellContents.Length; i++)
				{
					if (cellContents[i] == null)
					{
						// Unlike the row constructor, a null value here still takes a column, as
						// an empty string cell.
						row.Cells.Add(new PdfFlowTableStringCell());
					}
					//  if PdfImage, create PdfFlowTableImageCell
					else if (cellContents[i] is PdfImage)
					{
						if (defaultCellImageType)
							row.Cells.Add(m_table.CreateCell(cellContents[i]));
						else
							row.Cells.Add(new PdfFlowTableImageCell((PdfImage)cellContents[i]));
					}

					else if (cellContents[i] is PdfFormXObject)
					{
						if (defaultCellXObjType)
							row.Cells.Add(m_table.CreateCell(cellContents[i]));
						else
							row.Cells.Add(new PdfFlowTableFormXObjectCell((PdfFormXObject)cellContents[i]));

					}
					//  if PdfFlowCell
					else if (cellContents[i] is PdfFlowTableCell)
					{
						// A ready-made cell is added as it is, without being copied, so the same
						// instance must not be added to two rows.
						row.Cells.Add(cellContents[i] as PdfFlowTableCell);
					}
					//  if PdfFlowContent
					else if (cellContents[i] is PdfFlowContent)
					{
						// Other flow content is wrapped in a composite cell so it can sit inside a
						// table cell.
						PdfFlowTableCompositeCell innerTable = new PdfFlowTableCompositeCell();
						innerTable.Content.Add(cellContents[i] as PdfFlowContent);
						row.Cells.Add(innerTable);
					}
					else if (defaultCellStringType)
					{
						row.Cells.Add(m_table.CreateCell(cellContents[i]));
					}
					//  if any other object, use string
					else
						row.Cells.Add(new PdfFlowTableStringCell(cellContents[i].ToString()));
				}
			}

			return row;
		}
	}
}
