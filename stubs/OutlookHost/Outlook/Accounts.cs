// Stand-in for Outlook's accounts (Accounts, Account): views of the profile's mail accounts.
using System.Collections;
using System.Linq;
using OutlookHost;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class Accounts : IEnumerable
    {
        private readonly MapiProfile _profile;

        internal Accounts(MapiProfile profile)
        {
            _profile = profile;
        }

        public int Count => _profile.Accounts.Count;

        /// <summary>The account at a 1-based position.</summary>
        public Account this[object Index] => new Account(_profile.Accounts[System.Convert.ToInt32(Index) - 1]);

        public IEnumerator GetEnumerator() => _profile.Accounts.Select(a => new Account(a)).ToList().GetEnumerator();
    }

    public partial class Account
    {
        internal Account(RDOAccount account)
        {
            RdoAccount = account;
        }

        internal RDOAccount RdoAccount { get; }

        public string DisplayName => RdoAccount.Name;

        /// <summary>
        /// Only Exchange, IMAP and POP3 keep their own type; any other kind reads as
        /// olOtherAccount, though Outlook also reports olHttp and olEas.
        /// </summary>
        public OlAccountType AccountType =>
            RdoAccount.AccountType == rdoAccountType.atExchange ? OlAccountType.olExchange
            : RdoAccount.AccountType == rdoAccountType.atIMAP ? OlAccountType.olImap
            : RdoAccount.AccountType == rdoAccountType.atPOP3 ? OlAccountType.olPop3 : OlAccountType.olOtherAccount;

        public Recipient CurrentUser => RdoAccount.CurrentUser == null ? null : new Recipient(RdoAccount.CurrentUser);
    }
}
