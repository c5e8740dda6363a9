// Stand-in for the rest of Redemption's store objects that the add-in calls: the store interfaces, the
// store kinds (an Exchange mailbox with its offline-cache settings and server rules, a PST file), the
// search root, and RDOStores, the profile's stores with the default one.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using OutlookHost;

namespace Redemption
{
    public enum TxStoreKind
    {
        skUnknown = 0,
        skPstAnsi = 1,
        skPstUnicode = 2,
        skPrimaryExchangeMailbox = 3,
        skDelegateExchangeMailbox = 4,
        skPublicFolders = 5
    }

    public partial interface IRDOStore
    {
        string Name { get; }
        string EntryID { get; }
        TxStoreKind StoreKind { get; }
        bool Default { get; }
    }

    public partial interface IRDOStore2 : IRDOStore
    {
    }

    public partial interface IRDOExchangeStore : IRDOStore
    {
    }

    public partial class RDOStore : IRDOStore2
    {
        private RDOFolder _searchRootFolder;

        public virtual TxStoreKind StoreKind => TxStoreKind.skUnknown;

        /// <summary>True for the profile's default store (its first).</summary>
        public bool Default => Profile?.Stores.FirstOrDefault() == this;

        public RDOFolder SearchRootFolder => LazyInitializer.EnsureInitialized(ref _searchRootFolder, () => new RDOFolder(this, null, "Finder", "IPM.Note"));

        internal MapiProfile Profile => MapiProfile.Of(this);

        /// <summary>Adds a default folder of a mail message class under the parent (the IPM root when omitted).</summary>
        internal RDOFolder AddDefaultFolder(rdoDefaultFolders kind, string name, RDOFolder parent = null)
        {
            parent = parent ?? IPMRootFolder;
            var folder = new RDOFolder(this, parent, name, "IPM.Note");
            parent.Folders.List.Add(folder);
            _defaultFolders[kind] = folder;
            return folder;
        }

        public RDOMail GetMessageFromID(string EntryID, object Flags = null)
        {
            return FindMessage(EntryID)
                ?? throw new System.Runtime.InteropServices.COMException("Error in IMsgStore.OpenEntry: MAPI_E_NOT_FOUND", unchecked((int)0x8004010F));
        }
    }

    /// <summary>
    /// An Exchange mailbox, primary or delegate, cached in an OST file, with the folders Outlook adds to one:
    /// Junk Email, RSS Subscriptions and Sync Issues (with Conflicts, Local Failures and Server Failures).
    /// </summary>
    public partial class RDOExchangeMailboxStore : RDOStore, IRDOExchangeStore
    {
        private readonly bool _primary;

        public RDOExchangeMailboxStore(string name, bool primary = true) : base(name)
        {
            _primary = primary;
            AddDefaultFolder(rdoDefaultFolders.olFolderJunk, "Junk Email");
            AddDefaultFolder(rdoDefaultFolders.olFolderRssSubscriptions, "RSS Subscriptions");
            var syncIssues = AddDefaultFolder(rdoDefaultFolders.olFolderSyncIssues, "Sync Issues");
            AddDefaultFolder(rdoDefaultFolders.olFolderConflicts, "Conflicts", syncIssues);
            AddDefaultFolder(rdoDefaultFolders.olFolderLocalFailures, "Local Failures", syncIssues);
            AddDefaultFolder(rdoDefaultFolders.olFolderServerFailures, "Server Failures", syncIssues);
        }

        public override TxStoreKind StoreKind => _primary ? TxStoreKind.skPrimaryExchangeMailbox : TxStoreKind.skDelegateExchangeMailbox;

        public string OstPath { get; set; } = "";

        public int DaysToKeepOffline { get; set; }

        public int MonthsToKeepOffline { get; set; } = 12;

        /// <summary>The mailbox's server-side rules.</summary>
        public IRDORules Rules { get; } = new IRDORules();
    }

    public partial class RDOPstStore : RDOStore
    {
        public RDOPstStore(string name, string pstPath) : base(name)
        {
            PstPath = pstPath;
        }

        public override TxStoreKind StoreKind => TxStoreKind.skPstUnicode;

        public string PstPath { get; }
    }

    public partial class RDOStores : IEnumerable
    {
        private readonly MapiProfile _profile;

        internal RDOStores(MapiProfile profile)
        {
            _profile = profile;
        }

        public int Count => _profile.Stores.Count;

        /// <summary>The store at a 1-based position.</summary>
        public RDOStore this[object Index] => _profile.Stores[Convert.ToInt32(Index) - 1];

        public RDOStore DefaultStore => _profile.Stores.FirstOrDefault();

        public IEnumerator GetEnumerator() => new List<RDOStore>(_profile.Stores).GetEnumerator();
    }
}
