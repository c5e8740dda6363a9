using System.Collections.ObjectModel;

namespace Mivoza.Pdf.FlowDocument
{
    /// <summary>
    /// Represents the cells of a flow table row.
    /// </summary>
    public class PdfFlowTableCellCollection : Collection<PdfFlowTableCell>
    {
        private PdfFlowTableRow m_row;

        internal PdfFlowTableCellCollection(PdfFlowTableRow row)
        {
            m_row = row;
        }

        /// <summary>
        /// Inserts a cell and attaches it to the row; null cells hold the place of merged columns.
        /// </summary>
        protected override void InsertItem(int index, PdfFlowTableCell newItem)
        {
            if (newItem != null)
            {
                newItem.Row = m_row;
            }
            base.InsertItem(index, newItem);
        }

        /// <summary>
        /// Sets the cell at the index and attaches it to the row.
        /// </summary>
        protected override void SetItem(int index, PdfFlowTableCell newItem)
        {
            if (newItem != null)
            {
                newItem.Row = m_row;
            }
            base.SetItem(index, newItem);
        }
    }
}
