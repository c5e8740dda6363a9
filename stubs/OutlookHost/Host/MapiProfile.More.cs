// Stand-in for the rest of what a MAPI profile holds for the add-in: the connection state of its Exchange
// account (which the stand-in Outlook runner switches when the user goes offline or online), its user and
// address book.
using System;
using Redemption;

namespace OutlookHost
{
    public partial class MapiProfile
    {
        private rdoExchangeConnectionMode _exchangeConnectionMode = rdoExchangeConnectionMode.olCachedConnectedFull;

        /// <summary>The connection state; a change raises ConnectionStateChanged on the thread that made it.</summary>
        public rdoExchangeConnectionMode ExchangeConnectionMode
        {
            get => _exchangeConnectionMode;
            set
            {
                if (value != _exchangeConnectionMode)
                {
                    _exchangeConnectionMode = value;
                    ConnectionStateChanged?.Invoke();
                }
            }
        }

        public event Action ConnectionStateChanged;

        public string ExchangeMailboxServerName { get; set; } = "";

        public string ExchangeMailboxServerVersion { get; set; } = "";

        public RDOExchangeConnectionProperties ExchangeConnectionProperties { get; } = new RDOExchangeConnectionProperties();

        public RDOAddressEntry CurrentUser { get; set; }

        public RDOAddressBook AddressBook { get; } = new RDOAddressBook();

        /// <summary>Offline: disconnected or working offline.</summary>
        public bool Offline =>
            ExchangeConnectionMode == rdoExchangeConnectionMode.olOffline || ExchangeConnectionMode == rdoExchangeConnectionMode.olCachedOffline
            || ExchangeConnectionMode == rdoExchangeConnectionMode.olDisconnected || ExchangeConnectionMode == rdoExchangeConnectionMode.olCachedDisconnected;

        internal static MapiProfile[] All
        {
            get
            {
                lock (_profiles)
                {
                    return _profiles.ToArray();
                }
            }
        }

        /// <summary>The profile a store belongs to, or null.</summary>
        public static MapiProfile Of(RDOStore store)
        {
            lock (_profiles)
            {
                return _profiles.Find(p => p.Stores.Contains(store));
            }
        }
    }
}
