// Stand-in for Redemption's RDOAccounts, RDOAccountOrderList and RDOAccount: the accounts of an in-memory
// profile, in the profile's order.
using System.Collections.Generic;
using System.Linq;
using OutlookHost;

namespace Redemption
{
    public partial class RDOAccounts
    {
        private readonly MapiProfile _profile;

        internal RDOAccounts(MapiProfile profile)
        {
            _profile = profile;
        }

        public RDOAccountOrderList GetOrder(rdoAccountCategory AccountCategory)
        {
            return new RDOAccountOrderList(_profile.Accounts.Where(a => (a.AccountCategories & (int)AccountCategory) != 0).ToList());
        }
    }

    public partial class RDOAccountOrderList
    {
        private readonly List<RDOAccount> _accounts;

        internal RDOAccountOrderList(List<RDOAccount> accounts)
        {
            _accounts = accounts;
        }

        public int Count => _accounts.Count;

        /// <summary>The account at a 1-based position.</summary>
        public RDOAccount Item(object Index) => _accounts[(int)Index - 1];
    }

    public partial class RDOAccount
    {
        public RDOAccount(string name, int accountCategories)
        {
            Name = name;
            AccountCategories = accountCategories;
        }

        public string Name { get; }

        /// <summary>The rdoAccountCategory flags the account serves.</summary>
        public int AccountCategories { get; }
    }
}
