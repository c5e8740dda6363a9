// Stand-in for Redemption's TableFilter and Restriction* objects: a MAPI restriction tree, evaluated
// against the in-memory messages of a contents table with MAPI's rules (a comparison on a missing
// property fails).
using System;
using System.Collections.Generic;
using System.Linq;
using OutlookHost;

namespace Redemption
{
    public partial class TableFilter
    {
        private readonly MAPITable _table;

        internal TableFilter(MAPITable table)
        {
            _table = table;
        }

        internal Restriction Root { get; private set; }

        public void Clear()
        {
            Root = null;
            _table.Restriction = null;
        }

        public Restriction SetKind(RestrictionKind Kind) => Root = Restriction.Create(Kind);

        public void Restrict()
        {
            _table.Restriction = Root;
        }
    }

    public abstract partial class Restriction
    {
        /// <summary>
        /// Only AND, OR, NOT, content, property and exist restrictions are built; other kinds that
        /// Redemption supports, such as bitmask, size or compare-props, throw NotSupportedException
        /// here.
        /// </summary>
        internal static Restriction Create(RestrictionKind kind)
        {
            switch (kind)
            {
                case RestrictionKind.RES_AND: return new RestrictionAnd();
                case RestrictionKind.RES_OR: return new RestrictionOr();
                case RestrictionKind.RES_NOT: return new RestrictionNot();
                case RestrictionKind.RES_CONTENT: return new RestrictionContent();
                case RestrictionKind.RES_PROPERTY: return new RestrictionProperty();
                case RestrictionKind.RES_EXIST: return new RestrictionExist();
                default: throw new NotSupportedException(kind.ToString());
            }
        }

        internal abstract bool Matches(RDOMail mail);
    }

    public partial class RestrictionAnd : Restriction
    {
        private readonly List<Restriction> _children = new List<Restriction>();

        public Restriction Add(RestrictionKind Kind)
        {
            var child = Create(Kind);
            _children.Add(child);
            return child;
        }

        internal override bool Matches(RDOMail mail) => _children.All(c => c.Matches(mail));
    }

    public partial class RestrictionOr : Restriction
    {
        private readonly List<Restriction> _children = new List<Restriction>();

        public Restriction Add(RestrictionKind Kind)
        {
            var child = Create(Kind);
            _children.Add(child);
            return child;
        }

        internal override bool Matches(RDOMail mail) => _children.Any(c => c.Matches(mail));
    }

    public partial class RestrictionNot : Restriction
    {
        private Restriction _child;

        public Restriction SetKind(RestrictionKind Kind) => _child = Create(Kind);

        internal override bool Matches(RDOMail mail) => !_child.Matches(mail);
    }

    public partial class RestrictionContent : Restriction
    {
        public int ulPropTag { get; set; }

        public ContentFuzzyLevel ulFuzzyLevel { get; set; }

        public object lpProp { get; set; }

        internal override bool Matches(RDOMail mail)
        {
            // Only string values can match here, whereas MAPI also applies content restrictions to
            // binary properties. Among the fuzzy-level flags only FL_IGNORECASE is honoured;
            // FL_IGNORENONSPACE and FL_LOOSE have no effect.
            var value = mail.GetProp(ulPropTag) as string;
            var pattern = lpProp as string;
            if (value == null || pattern == null)
            {
                return false;
            }
            var comparison = (ulFuzzyLevel & ContentFuzzyLevel.FL_IGNORECASE) != 0 ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
            switch ((int)ulFuzzyLevel & 0xFFFF)
            {
                case (int)ContentFuzzyLevel.FL_PREFIX: return value.StartsWith(pattern, comparison);
                case (int)ContentFuzzyLevel.FL_SUBSTRING: return value.IndexOf(pattern, comparison) >= 0;
                default: return string.Equals(value, pattern, comparison);
            }
        }
    }

    public partial class RestrictionProperty : Restriction
    {
        public int ulPropTag { get; set; }

        public PropsRelop relop { get; set; }

        public object lpProp { get; set; }

        internal override bool Matches(RDOMail mail)
        {
            var value = mail.GetProp(ulPropTag);
            if (value == null || lpProp == null)
            {
                return false;
            }
            var order = PropCompare.Compare(value, lpProp);
            switch (relop)
            {
                case PropsRelop.RELOP_LT: return order < 0;
                case PropsRelop.RELOP_LE: return order <= 0;
                case PropsRelop.RELOP_GT: return order > 0;
                case PropsRelop.RELOP_GE: return order >= 0;
                case PropsRelop.RELOP_EQ: return order == 0;
                case PropsRelop.RELOP_NE: return order != 0;
                default: throw new NotSupportedException(relop.ToString());
            }
        }
    }

    public partial class RestrictionExist : Restriction
    {
        public int ulPropTag { get; set; }

        internal override bool Matches(RDOMail mail) => mail.GetProp(ulPropTag) != null;
    }
}
