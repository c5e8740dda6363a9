// Stand-in for the rest of Redemption's session that the add-in calls: the profile's stores, default
// folders, messages by entry ID, its user and address book, and the Exchange connection state and its change.
using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace Redemption
{
    public partial interface IRDOSession
    {
        RDOMail GetMessageFromID(string EntryIDMessage, object EntryIDStore = null, object Flags = null);

        RDOAddressBook AddressBook { get; }
    }

    public partial class RDOSession
    {
        public RDOStores Stores => new RDOStores(Profile);

        public RDOAddressBook AddressBook => Profile.AddressBook;

        public RDOAddressEntry CurrentUser => Profile.CurrentUser;

        public rdoExchangeConnectionMode ExchangeConnectionMode => Profile.ExchangeConnectionMode;

        public string ExchangeMailboxServerName => Profile.ExchangeMailboxServerName;

        public bool Offline => Profile.Offline;

        /// <summary>Fires when the profile's Exchange connection goes offline or online.</summary>
        public event Action OnConnectionStateChange
        {
            add => Profile.ConnectionStateChanged += value;
            remove => Profile.ConnectionStateChanged -= value;
        }

        public string ExchangeMailboxServerVersion => Profile.ExchangeMailboxServerVersion;

        public RDOExchangeConnectionProperties ExchangeConnectionProperties => Profile.ExchangeConnectionProperties;

        /// <summary>The version of the MAPI system (this stand-in's).</summary>
        public string MAPIVersion => typeof(RDOSession).Assembly.GetName().Version.ToString();

        public dynamic GetRDOObjectFromOutlookObject(object OutlookObject, object ShareMapiObject) => GetRDOObjectFromOutlookObject(OutlookObject);

        public RDOFolder GetDefaultFolder(rdoDefaultFolders FolderType) => Stores.DefaultStore.GetDefaultFolder(FolderType);

        public RDOMail GetMessageFromID(string EntryIDMessage, object EntryIDStore = null, object Flags = null)
        {
            return Profile.Stores
                .Where(s => EntryIDStore == null || CompareEntryIDs(s.EntryID, (string)EntryIDStore))
                .Select(s => s.FindMessage(EntryIDMessage))
                .FirstOrDefault(m => m != null)
                ?? throw new COMException("Error in IMsgStore.OpenEntry: MAPI_E_NOT_FOUND", unchecked((int)0x8004010F));
        }

        /// <summary>Entry IDs are hex strings here; two name the same object when they match without regard to case.</summary>
        public bool CompareEntryIDs(string EntryID1, string EntryID2) => string.Equals(EntryID1, EntryID2, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>How the profile reaches its Exchange server over HTTP (RPC over HTTP settings).</summary>
    public partial class RDOExchangeConnectionProperties
    {
        public int ROH_AuthScheme { get; set; }

        public bool ROH_HttpFirstOnFast { get; set; }

        public bool ROH_HttpFirstOnSlow { get; set; }

        public bool ROH_MutualAuthentication { get; set; }

        public bool ROH_OnlySSL { get; set; } = true;

        public string ROH_ProxyPrincipalName { get; set; } = "";

        public string ROH_ProxyServer { get; set; } = "";
    }
}
