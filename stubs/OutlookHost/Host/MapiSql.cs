// Stand-in for the SQL engine of Redemption's MAPITable.ExecSQL: runs
// SELECT columns FROM Folder [WHERE condition] [ORDER BY column [ASC|DESC], ...] over in-memory messages.
// Columns are Outlook property names or quoted property tags ("0x0037001F" or a proptag URL); conditions
// take AND, OR, NOT, parentheses, IS [NOT] NULL, LIKE and = <> != < > <= >=.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using ADODB;
using Redemption;

namespace OutlookHost
{
    public static partial class MapiSql
    {
        /// <summary>
        /// Only these eight Outlook names resolve here; any other property must be given as a tag,
        /// or Tag throws. Redemption's ExecSQL also knows further Outlook property names, such as
        /// SenderName.
        /// </summary>
        private static readonly Dictionary<string, int> _names = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase)
        {
            ["EntryID"] = 0x0FFF0102,
            ["Subject"] = 0x0037001F,
            ["Body"] = 0x1000001F,
            ["MessageClass"] = 0x001A001F,
            ["SentOn"] = 0x00390040,
            ["ReceivedTime"] = 0x0E060040,
            ["CreationTime"] = 0x30070040,
            ["LastModificationTime"] = 0x30080040,
        };

        public static Recordset Execute(string sql, List<RDOMail> messages)
        {
            var p = new Parser(Tokenize(sql));
            p.Expect("SELECT");
            var columns = new List<string>();
            do
            {
                columns.Add(p.Next().Text);
            } while (p.Accept(","));
            p.Expect("FROM");
            p.Next();
            Func<RDOMail, bool> where = m => true;
            if (p.Accept("WHERE"))
            {
                where = p.Or();
            }
            IEnumerable<RDOMail> rows = messages.Where(where);
            if (p.Accept("ORDER"))
            {
                p.Expect("BY");
                IOrderedEnumerable<RDOMail> ordered = null;
                do
                {
                    var tag = Tag(p.Next().Text);
                    var descending = p.Accept("DESC");
                    if (!descending)
                    {
                        p.Accept("ASC");
                    }
                    var comparer = Comparer<object>.Create((a, b) => a == null ? (b == null ? 0 : -1) : b == null ? 1 : PropCompare.Compare(a, b));
                    Func<RDOMail, object> key = m => m.GetProp(tag);
                    ordered = ordered == null
                        ? (descending ? rows.OrderByDescending(key, comparer) : rows.OrderBy(key, comparer))
                        : (descending ? ordered.ThenByDescending(key, comparer) : ordered.ThenBy(key, comparer));
                } while (p.Accept(","));
                rows = ordered;
            }
            if (!p.AtEnd)
            {
                throw new ArgumentException("Unexpected text in SQL: " + p.Next().Text);
            }
            var tags = columns.Select(Tag).ToArray();
            // ToList copies every selected row now, so the returned recordset keeps the values as
            // they were at this call. A real ADODB Recordset has no constructor taking columns and
            // rows; it is filled through Open or AddNew.
            var records = rows.Select(m => tags.Select(t => FieldValue(m.GetProp(t))).ToArray()).ToList();
            return new Recordset(columns, records);
        }

        private static object FieldValue(object value) =>
            value == null ? DBNull.Value : value is byte[] bytes ? PropTags.ToHex(bytes) : value;

        private static int Tag(string name)
        {
            if (_names.TryGetValue(name, out var tag) || PropTags.TryParse(name, out tag))
            {
                return tag;
            }
            throw new ArgumentException("Unknown property in SQL: " + name);
        }

        private struct Token
        {
            public string Text;
            public char Kind; // i identifier, q quoted identifier, s string, n number, o operator
        }

        private static List<Token> Tokenize(string sql)
        {
            var tokens = new List<Token>();
            var i = 0;
            while (i < sql.Length)
            {
                var c = sql[i];
                if (char.IsWhiteSpace(c))
                {
                    i++;
                }
                else if (c == '"' || c == '\'')
                {
                    var text = new StringBuilder();
                    i++;
                    while (i < sql.Length && !(sql[i] == c && (i + 1 >= sql.Length || sql[i + 1] != c)))
                    {
                        text.Append(sql[i]);
                        i += sql[i] == c ? 2 : 1;
                    }
                    i++;
                    tokens.Add(new Token { Text = text.ToString(), Kind = c == '"' ? 'q' : 's' });
                }
                else if (char.IsLetterOrDigit(c) || c == '_')
                {
                    var start = i;
                    while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '.'))
                    {
                        i++;
                    }
                    var text = sql.Substring(start, i - start);
                    tokens.Add(new Token { Text = text, Kind = char.IsDigit(c) ? 'n' : 'i' });
                }
                else
                {
                    var two = i + 1 < sql.Length ? sql.Substring(i, 2) : null;
                    var text = two == "<>" || two == "!=" || two == "<=" || two == ">=" ? two : c.ToString();
                    i += text.Length;
                    tokens.Add(new Token { Text = text, Kind = 'o' });
                }
            }
            return tokens;
        }

        private class Parser
        {
            private readonly List<Token> _tokens;
            private int _pos;

            public Parser(List<Token> tokens)
            {
                _tokens = tokens;
            }

            public bool AtEnd => _pos >= _tokens.Count;

            public Token Next() => !AtEnd ? _tokens[_pos++] : throw new ArgumentException("Unexpected end of SQL");

            public bool Accept(string word)
            {
                if (!AtEnd && _tokens[_pos].Kind != 'q' && _tokens[_pos].Kind != 's' && string.Equals(_tokens[_pos].Text, word, StringComparison.OrdinalIgnoreCase))
                {
                    _pos++;
                    return true;
                }
                return false;
            }

            public void Expect(string word)
            {
                if (!Accept(word))
                {
                    throw new ArgumentException("Expected " + word + " in SQL");
                }
            }

            public Func<RDOMail, bool> Or()
            {
                var left = And();
                while (Accept("OR"))
                {
                    var l = left;
                    var r = And();
                    left = m => l(m) || r(m);
                }
                return left;
            }

            private Func<RDOMail, bool> And()
            {
                var left = Unary();
                while (Accept("AND"))
                {
                    var l = left;
                    var r = Unary();
                    left = m => l(m) && r(m);
                }
                return left;
            }

            private Func<RDOMail, bool> Unary()
            {
                if (Accept("NOT"))
                {
                    var inner = Unary();
                    return m => !inner(m);
                }
                if (Accept("("))
                {
                    var inner = Or();
                    Expect(")");
                    return inner;
                }
                var left = Operand();
                if (Accept("IS"))
                {
                    var not = Accept("NOT");
                    Expect("NULL");
                    return m => (left(m) == null) != not;
                }
                if (Accept("LIKE"))
                {
                    var pattern = "^" + Regex.Escape(Next().Text).Replace("%", ".*").Replace("_", ".") + "$";
                    var regex = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    return m => left(m) is string s && regex.IsMatch(s);
                }
                var op = Next().Text;
                var right = Operand();
                return m =>
                {
                    var a = left(m);
                    var b = right(m);
                    if (a == null || b == null)
                    {
                        return false;
                    }
                    var order = PropCompare.Compare(a, b);
                    switch (op)
                    {
                        case "=": return order == 0;
                        case "<>":
                        case "!=": return order != 0;
                        case "<": return order < 0;
                        case "<=": return order <= 0;
                        case ">": return order > 0;
                        case ">=": return order >= 0;
                        default: throw new ArgumentException("Unknown operator in SQL: " + op);
                    }
                };
            }

            private Func<RDOMail, object> Operand()
            {
                var token = Next();
                switch (token.Kind)
                {
                    case 's':
                        return m => token.Text;
                    case 'n':
                        var number = decimal.Parse(token.Text, System.Globalization.CultureInfo.InvariantCulture);
                        return m => number;
                    default:
                        var tag = Tag(token.Text);
                        return m => m.GetProp(tag);
                }
            }
        }
    }
}
