// Stand-in for Redemption's address book objects (RDOAddressBook, RDOAddressList, RDOAddressEntry,
// RDOAddressEntries, RDODistListItem): the profile's global address list held in memory, with Exchange
// users, SMTP one-offs and distribution lists and their members.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Redemption
{
    public partial class RDOAddressBook
    {
        public RDOAddressList GAL { get; } = new RDOAddressList();
    }

    public partial class RDOAddressList
    {
        internal RDOAddressList()
        {
        }

        public RDOAddressEntries AddressEntries { get; } = new RDOAddressEntries();

        /// <summary>The entry whose name, address or SMTP address is the given one; an error when none is.</summary>
        public RDOAddressEntry ResolveName(string Name)
        {
            return Find(Name) ?? throw new System.Runtime.InteropServices.COMException("Could not resolve " + Name, unchecked((int)0x8004010F));
        }

        internal RDOAddressEntry Find(string name) =>
            AddressEntries.List.FirstOrDefault(e => string.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase)
                || string.Equals(e.Address, name, StringComparison.OrdinalIgnoreCase)
                || string.Equals(e.SMTPAddress, name, StringComparison.OrdinalIgnoreCase));
    }

    public partial class RDOAddressEntries
    {
        internal List<RDOAddressEntry> List { get; } = new List<RDOAddressEntry>();

        public int Count => List.Count;

        /// <summary>The entry at a 1-based position.</summary>
        public RDOAddressEntry this[object Index] => List[Convert.ToInt32(Index) - 1];

        public void Add(RDOAddressEntry entry) => List.Add(entry);
    }

    /// <summary>
    /// An address: Type "SMTP" with the SMTP address as Address, or "EX" with an X.500 Address and the SMTP
    /// address in SMTPAddress. DisplayType: 0 user, 1 distribution list, 5 private list, 6 remote user.
    /// </summary>
    public partial class RDOAddressEntry
    {
        public RDOAddressEntry(string name, string smtpAddress, string type = "SMTP", int displayType = 0)
        {
            Name = name;
            SMTPAddress = smtpAddress;
            Type = type;
            DisplayType = displayType;
            Address = type == "EX" ? "/o=ExchangeLabs/ou=Exchange Administrative Group/cn=Recipients/cn=" + name.Replace(" ", "") : smtpAddress;
        }

        public string Name { get; }

        public string Address { get; }

        public string SMTPAddress { get; }

        public string Type { get; }

        public int DisplayType { get; }

        /// <summary>The members of a distribution list (empty for a user).</summary>
        public RDOAddressEntries Members { get; } = new RDOAddressEntries();

        public RDODistListItem GetDistList() => DisplayType == 1 || DisplayType == 5 ? new RDODistListItem(this) : null;
    }

    public partial class RDODistListItem
    {
        private readonly RDOAddressEntry _entry;

        internal RDODistListItem(RDOAddressEntry entry)
        {
            _entry = entry;
        }

        public RDOAddressEntries Members => _entry.Members;
    }
}
