// Stand-in for Redemption's MAPITable: the contents table of an in-memory folder, with restriction,
// columns, sort, a row cursor, and ExecSQL over the folder's messages (returning an ADODB recordset).
using System;
using System.Collections.Generic;
using System.Linq;
using OutlookHost;

namespace Redemption
{
    public partial class MAPITable
    {
        private readonly RDOItems _items;
        private int _sortTag;
        private bool _sortDescending;
        private bool _sorted;
        private int _cursor;

        internal MAPITable(RDOItems items)
        {
            _items = items;
            Filter = new TableFilter(this);
        }

        internal Restriction Restriction { get; set; }

        public TableFilter Filter { get; }

        /// <summary>The property tags each row holds, in order.</summary>
        public object Columns { get; set; }

        public int RowCount => Rows().Count;

        public void Sort(object Property, object Descending = null)
        {
            _sortTag = (int)Property;
            _sortDescending = Descending is bool descending && descending;
            _sorted = true;
        }

        public void GoToFirst()
        {
            _cursor = 0;
        }

        /// <summary>Up to Count rows from the cursor, each an object[] of the column values; null when none are left.</summary>
        public dynamic GetRows(int Count)
        {
            var rows = Rows();
            if (_cursor >= rows.Count)
            {
                return null;
            }
            var columns = (int[])Columns;
            var page = rows.Skip(_cursor).Take(Count)
                .Select(m => (object)columns.Select(m.GetProp).ToArray())
                .ToArray();
            _cursor += page.Length;
            return page;
        }

        public dynamic ExecSQL(string SQLCommand) => MapiSql.Execute(SQLCommand, _items.Snapshot());

        private List<RDOMail> Rows()
        {
            IEnumerable<RDOMail> rows = _items.Snapshot();
            var restriction = Restriction;
            if (restriction != null)
            {
                rows = rows.Where(restriction.Matches);
            }
            if (_sorted)
            {
                var comparer = Comparer<object>.Create(CompareNullsLast);
                rows = _sortDescending ? rows.OrderByDescending(m => m.GetProp(_sortTag), comparer) : rows.OrderBy(m => m.GetProp(_sortTag), comparer);
            }
            return rows.ToList();
        }

        private static int CompareNullsLast(object a, object b) =>
            a == null ? (b == null ? 0 : -1) : b == null ? 1 : PropCompare.Compare(a, b);
    }
}
