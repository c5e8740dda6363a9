// Stand-in for ADO's Recordset, Fields and Field (ADODB), as MAPITable.ExecSQL returns it: a static,
// client-side recordset of rows held in memory. NULL values read as DBNull, as in ADO.
using System;
using System.Collections.Generic;

namespace ADODB
{
    public partial class Recordset
    {
        private readonly List<string> _names;
        private readonly List<object[]> _rows;
        private int _position;

        public Recordset(List<string> names, List<object[]> rows)
        {
            _names = names;
            _rows = rows;
            Fields = new Fields(this);
        }

        public int PageSize { get; set; } = 10;

        public int PageCount => (_rows.Count + PageSize - 1) / PageSize;

        public bool EOF => _position >= _rows.Count;

        public Fields Fields { get; }

        public void MoveNext()
        {
            if (EOF)
            {
                throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            }
            _position++;
        }

        internal object Value(object index)
        {
            if (EOF)
            {
                throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            }
            var column = index is int i ? i : _names.FindIndex(n => string.Equals(n, (string)index, StringComparison.OrdinalIgnoreCase));
            if (column < 0 || column >= _names.Count)
            {
                throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
            }
            return _rows[_position][column];
        }
    }

    public partial class Fields
    {
        private readonly Recordset _recordset;

        internal Fields(Recordset recordset)
        {
            _recordset = recordset;
        }

        /// <summary>
        /// A Field here copies the value of the current row when fetched; an ADO Field follows the
        /// recordset's current record, so one kept across MoveNext reads the new row.
        /// </summary>
        public Field this[object Index] => new Field(_recordset.Value(Index));
    }

    public partial class Field
    {
        internal Field(object value)
        {
            Value = value;
        }

        public object Value { get; }
    }
}
