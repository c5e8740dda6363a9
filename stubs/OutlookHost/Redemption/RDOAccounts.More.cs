// Stand-in for the rest of Redemption's accounts that the add-in calls: the accounts by position, their
// kind, user and send stamp, and the Exchange and IMAP accounts with their stores.
using System;
using System.Runtime.CompilerServices;

namespace Redemption
{
    public enum rdoAccountType
    {
        atOther = 0,
        atExchange = 1,
        atPOP3 = 2,
        atIMAP = 3
    }

    public partial class RDOAccounts
    {
        public int Count => _profile.Accounts.Count;

        /// <summary>The account at a 1-based position.</summary>
        public RDOAccount this[object Index] => _profile.Accounts[Convert.ToInt32(Index) - 1];
    }

    public partial class RDOAccountOrderList
    {
        /// <summary>The account at a 1-based position (the list's default member).</summary>
        [IndexerName("Account")]
        public RDOAccount this[object Index] => Item(Convert.ToInt32(Index));
    }

    public partial class RDOAccount
    {
        public virtual rdoAccountType AccountType => rdoAccountType.atOther;

        public string AccountTypeStr => AccountType.ToString().Substring(2);

        /// <summary>The account's own user.</summary>
        public RDOAddressEntry CurrentUser { get; set; }

        /// <summary>The stamp this account puts on the mail it sends (PR_ORIGINATOR... "send stamp").</summary>
        public string SendStamp { get; set; } = Guid.NewGuid().ToString("N");
    }

    public partial class RDOExchangeAccount : RDOAccount
    {
        public RDOExchangeAccount(string name, RDOStore primaryStore) : base(name, (int)(rdoAccountCategory.acStore | rdoAccountCategory.acMail | rdoAccountCategory.acAddressBook))
        {
            PrimaryStore = primaryStore;
        }

        public override rdoAccountType AccountType => rdoAccountType.atExchange;

        public RDOStore PrimaryStore { get; }
    }

    public partial class RDOIMAPAccount : RDOAccount
    {
        public RDOIMAPAccount(string name, RDOStore store) : base(name, (int)(rdoAccountCategory.acStore | rdoAccountCategory.acMail))
        {
            Store = store;
        }

        public override rdoAccountType AccountType => rdoAccountType.atIMAP;

        public RDOStore Store { get; }
    }
}
