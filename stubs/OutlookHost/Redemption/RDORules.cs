// Stand-in for Redemption's server-side rules of an Exchange mailbox (IRDORules, RDORule, RDORuleActions,
// RDORuleActionMoveorCopy), held in memory: the stand-in Outlook adds the rules a user has.
using System;
using System.Collections.Generic;

namespace Redemption
{
    public partial class IRDORules
    {
        internal List<RDORule> List { get; } = new List<RDORule>();

        public int Count => List.Count;

        /// <summary>The rule at a 1-based position.</summary>
        public RDORule this[object Index] => List[Convert.ToInt32(Index) - 1];

        public RDORule Create(string Name)
        {
            var rule = new RDORule(Name);
            List.Add(rule);
            return rule;
        }
    }

    public partial class RDORule
    {
        internal RDORule(string name)
        {
            Name = name;
        }

        public string Name { get; }

        public bool Enabled { get; set; } = true;

        public RDORuleActions Actions { get; } = new RDORuleActions();
    }

    public partial class RDORuleActions
    {
        public RDORuleActionMoveorCopy MoveToFolder { get; } = new RDORuleActionMoveorCopy();
    }

    /// <summary>A move action: off until enabled, moving mail to the folder with FolderEntryID.</summary>
    public partial class RDORuleActionMoveorCopy
    {
        public bool Enabled { get; set; }

        public string FolderEntryID { get; set; }
    }
}
