// Stand-in for Outlook's recipients and addresses (Recipients, Recipient, AddressEntry, AddressEntries,
// ExchangeUser, ExchangeDistributionList): views of the message's recipients and of the address book
// entries they resolved to.
using System;
using System.Collections;
using System.Linq;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class Recipients : IEnumerable
    {
        private readonly RDORecipients _recipients;

        internal Recipients(RDORecipients recipients)
        {
            _recipients = recipients;
        }

        public int Count => _recipients.Count;

        /// <summary>The recipient at a 1-based position.</summary>
        public Recipient this[object Index] => new Recipient(_recipients[Index]);

        public Recipient Add(string Name) => new Recipient(_recipients.Add(Name));

        public bool ResolveAll() => _recipients.ResolveAll();

        public IEnumerator GetEnumerator() => _recipients.List.Select(r => new Recipient(r)).ToList().GetEnumerator();
    }

    public partial class Recipient
    {
        private readonly RDORecipient _recipient;
        private readonly RDOAddressEntry _entry;

        internal Recipient(RDORecipient recipient)
        {
            _recipient = recipient;
            _entry = recipient.AddressEntry;
        }

        internal Recipient(RDOAddressEntry entry)
        {
            _entry = entry;
        }

        public string Name => _recipient?.Name ?? _entry.Name;

        public string Address => _recipient?.Address ?? _entry.Address;

        /// <summary>OlMailRecipientType: 1 To, 2 CC, 3 BCC.</summary>
        public int Type
        {
            get => _recipient?.Type ?? (int)OlMailRecipientType.olTo;
            set => _recipient.Type = value;
        }

        public OlDisplayType DisplayType => (OlDisplayType)(_entry?.DisplayType ?? 0);

        public bool Resolved => _entry != null;

        public AddressEntry AddressEntry => _entry == null ? null : new AddressEntry(_entry);

        /// <summary>
        /// Unlike Outlook, where it reads the recipient's own properties, this gives the address
        /// entry's accessor, and null for an unresolved recipient.
        /// </summary>
        public PropertyAccessor PropertyAccessor => AddressEntry?.PropertyAccessor;
    }

    public partial class AddressEntry
    {
        internal AddressEntry(RDOAddressEntry entry)
        {
            Entry = entry;
        }

        internal RDOAddressEntry Entry { get; }

        public string Name => Entry.Name;

        public string Address => Entry.Address;

        /// <summary>"EX" for an Exchange entry, "SMTP" for an SMTP address.</summary>
        public string Type => Entry.Type;

        public OlDisplayType DisplayType => (OlDisplayType)Entry.DisplayType;

        public OlAddressEntryUserType AddressEntryUserType
        {
            // This is worked out from Type and DisplayType alone: a non-EX entry is only ever SMTP
            // or an Outlook list, and an EX forum comes out as a user. Outlook also reports
            // contact, LDAP and public-folder entries.
            get
            {
                var list = Entry.DisplayType == 1 || Entry.DisplayType == 5;
                if (Entry.Type != "EX")
                {
                    return list ? OlAddressEntryUserType.olOutlookDistributionListAddressEntry : OlAddressEntryUserType.olSmtpAddressEntry;
                }
                return list ? OlAddressEntryUserType.olExchangeDistributionListAddressEntry
                    : Entry.DisplayType == 6 ? OlAddressEntryUserType.olExchangeRemoteUserAddressEntry : OlAddressEntryUserType.olExchangeUserAddressEntry;
            }
        }

        /// <summary>The members of a distribution list.</summary>
        public AddressEntries Members => new AddressEntries(Entry.Members);

        /// <summary>The entry's properties: display name, address type and address, SMTP address and proxy addresses.</summary>
        public PropertyAccessor PropertyAccessor => new PropertyAccessor(Property, (t, v) => throw new UnauthorizedAccessException("Address entries are read-only."));

        /// <summary>The Exchange user of an Exchange user entry, or Nothing.</summary>
        public ExchangeUser GetExchangeUser() => Entry.Type == "EX" && Entry.DisplayType != 1 && Entry.DisplayType != 5 ? new ExchangeUser(Entry) : null;

        /// <summary>The Exchange list of an Exchange distribution list entry, or Nothing.</summary>
        public ExchangeDistributionList GetExchangeDistributionList() => Entry.Type == "EX" && Entry.DisplayType == 1 ? new ExchangeDistributionList(Entry) : null;

        private object Property(object tag)
        {
            // Only these five property ids answer, whatever the type half of the tag, and any
            // other gives null, so GetProperty throws; Outlook reads any property the entry has.
            if (OutlookHost.PropTags.TryParse(tag, out var t))
            {
                switch ((int)((uint)t >> 16))
                {
                    case 0x3001:
                        return Entry.Name;
                    case 0x3002:
                        return Entry.Type;
                    case 0x3003:
                        return Entry.Address;
                    case 0x39FE:
                        return Entry.SMTPAddress;
                    // This holds only the SMTP address with an SMTP: prefix, not all of the
                    // entry's Exchange proxy addresses.
                    case 0x800F:
                        return new[] { "SMTP:" + Entry.SMTPAddress };
                }
            }
            return null;
        }
    }

    public partial class AddressEntries : IEnumerable
    {
        private readonly RDOAddressEntries _entries;

        internal AddressEntries(RDOAddressEntries entries)
        {
            _entries = entries;
        }

        public int Count => _entries.Count;

        /// <summary>The entry at a 1-based position.</summary>
        public AddressEntry this[object Index] => new AddressEntry(_entries[Index]);

        public IEnumerator GetEnumerator() => _entries.List.Select(e => new AddressEntry(e)).ToList().GetEnumerator();
    }

    public partial class ExchangeUser : AddressEntry
    {
        internal ExchangeUser(RDOAddressEntry entry) : base(entry)
        {
        }

        public string PrimarySmtpAddress => Entry.SMTPAddress;
    }

    public partial class ExchangeDistributionList : AddressEntry
    {
        internal ExchangeDistributionList(RDOAddressEntry entry) : base(entry)
        {
        }

        public string PrimarySmtpAddress => Entry.SMTPAddress;
    }
}
