// Stand-in for Outlook's search results (Search, Table, Columns, Column, Row): the messages an
// AdvancedSearch found, read as a table row by row with the columns asked for.
using System;
using System.Collections.Generic;
using System.Linq;
using ADODB;
using OutlookHost;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class Search
    {
        private readonly List<RDOFolder> _scope;
        private readonly string _filter;
        private readonly bool _subFolders;
        private List<RDOMail> _results = new List<RDOMail>();

        internal Search(List<RDOFolder> scope, string filter, bool subFolders, string tag)
        {
            _scope = scope;
            _filter = filter;
            _subFolders = subFolders;
            Tag = tag;
        }

        public string Tag { get; }

        public Table GetTable() => new Table(_results);

        /// <summary>
        /// The search runs in one synchronous pass over the messages present at the call; Outlook's
        /// AdvancedSearch runs in the background and signals its end with AdvancedSearchComplete.
        /// </summary>
        internal void Run()
        {
            var messages = _scope.SelectMany(f => _subFolders ? f.AllMessages() : f.Items.Snapshot()).ToList();
            var condition = (_filter ?? "").Trim();
            if (condition.StartsWith("@SQL=", StringComparison.OrdinalIgnoreCase))
            {
                condition = condition.Substring(5);
            }
            if (condition.Length == 0)
            {
                _results = messages;
                return;
            }
            Recordset rs = MapiSql.Execute("SELECT EntryID FROM Folder WHERE " + condition, messages);
            var ids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            while (!rs.EOF)
            {
                ids.Add((string)rs.Fields["EntryID"].Value);
                rs.MoveNext();
            }
            _results = messages.Where(m => ids.Contains(m.EntryID)).ToList();
        }
    }

    public partial class Table
    {
        private readonly List<RDOMail> _rows;
        private int _next;

        internal Table(List<RDOMail> rows)
        {
            _rows = rows;
        }

        /// <summary>
        /// Columns start empty, so a row has no values until columns are added; Outlook's table
        /// starts with default columns such as EntryID and Subject.
        /// </summary>
        public Columns Columns { get; } = new Columns();

        public bool EndOfTable => _next >= _rows.Count;

        public int GetRowCount() => _rows.Count;

        /// <summary>The next row (Nothing past the end), holding the values of the table's columns.</summary>
        public Row GetNextRow()
        {
            if (EndOfTable)
            {
                return null;
            }
            var message = _rows[_next++];
            return new Row(Columns.Names.ToList(), Columns.Names.Select(n => (object)message.Fields[MapiSql.TagOf(n)]).ToList());
        }
    }

    public partial class Columns
    {
        internal List<string> Names { get; } = new List<string>();

        public int Count => Names.Count;

        public Column Add(string Name)
        {
            Names.Add(Name);
            return new Column(Name);
        }

        public void RemoveAll() => Names.Clear();
    }

    public partial class Column
    {
        internal Column(string name)
        {
            Name = name;
        }

        public string Name { get; }
    }

    public partial class Row
    {
        private readonly List<string> _names;
        private readonly List<object> _values;

        internal Row(List<string> names, List<object> values)
        {
            _names = names;
            _values = values;
        }

        /// <summary>The value of a column, by 1-based position or by name; binary values come as hex strings.</summary>
        public object this[object Index]
        {
            get
            {
                var i = Index is string name ? _names.FindIndex(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)) : Convert.ToInt32(Index) - 1;
                var value = _values[i];
                return value is byte[] bytes ? PropTags.ToHex(bytes) : value;
            }
        }
    }
}
