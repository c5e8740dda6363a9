// Stand-in for the rest of Redemption's RDOItems that the add-in calls: a message by position, and
// Restrict, which gives the messages that match a condition ("<property> is [not] NULL", or an SQL
// condition as MAPITable.ExecSQL takes it).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using ADODB;
using OutlookHost;

namespace Redemption
{
    public partial class RDOItems
    {
        private static readonly Regex NullTest = new Regex("^\\s*\"?(?<name>[^\"]+?)\"?\\s+is\\s+(?<not>not\\s+)?null\\s*$", RegexOptions.IgnoreCase);

        /// <summary>The message at a 1-based position.</summary>
        public RDOMail this[object Index]
        {
            get
            {
                lock (List)
                {
                    return List[Convert.ToInt32(Index) - 1];
                }
            }
        }

        public RDOItems Restrict(string Filter)
        {
            var messages = Snapshot();
            IEnumerable<RDOMail> matching;
            var test = NullTest.Match(Filter);
            if (test.Success)
            {
                var name = test.Groups["name"].Value;
                var wantNull = !test.Groups["not"].Success;
                matching = messages.Where(m => (m.Fields[name] == null) == wantNull);
            }
            else
            {
                Recordset rs = MapiSql.Execute("SELECT EntryID FROM Folder WHERE " + Filter, messages);
                var ids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                while (!rs.EOF)
                {
                    ids.Add((string)rs.Fields["EntryID"].Value);
                    rs.MoveNext();
                }
                matching = messages.Where(m => ids.Contains(m.EntryID));
            }
            var restricted = new RDOItems(_folder);
            restricted.List.AddRange(matching);
            return restricted;
        }
    }
}
