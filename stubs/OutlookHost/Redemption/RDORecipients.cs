// Stand-in for Redemption's RDORecipients and RDORecipient: the recipients of an in-memory message,
// resolved against the profile's address book (an unknown address resolves to a one-off SMTP entry).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Redemption
{
    public partial class RDORecipients
    {
        private readonly RDOMail _mail;

        internal RDORecipients(RDOMail mail)
        {
            _mail = mail;
        }

        internal List<RDORecipient> List { get; } = new List<RDORecipient>();

        public int Count => List.Count;

        /// <summary>The recipient at a 1-based position.</summary>
        public RDORecipient this[object Index] => List[Convert.ToInt32(Index) - 1];

        /// <summary>Adds a To recipient by name or address; it is resolved at once when the address book knows it.</summary>
        public RDORecipient Add(object Name)
        {
            var recipient = new RDORecipient((string)Name, AddressBookOf(_mail));
            List.Add(recipient);
            return recipient;
        }

        /// <summary>True when every recipient resolved.</summary>
        public bool ResolveAll(object ShowDialog = null, object ParentWndHandle = null)
        {
            foreach (var r in List)
            {
                r.Resolve();
            }
            return List.All(r => r.Resolved);
        }

        private static RDOAddressBook AddressBookOf(RDOMail mail) => mail?.Store?.Profile?.AddressBook;
    }

    public partial class RDORecipient
    {
        private readonly RDOAddressBook _addressBook;

        internal RDORecipient(string name, RDOAddressBook addressBook)
        {
            Name = name;
            _addressBook = addressBook;
            Resolve();
        }

        public string Name { get; private set; }

        /// <summary>1 To, 2 CC, 3 BCC (OlMailRecipientType).</summary>
        public int Type { get; set; } = 1;

        public bool Resolved => AddressEntry != null;

        public RDOAddressEntry AddressEntry { get; private set; }

        public string Address => AddressEntry?.Address ?? Name;

        public int DisplayType => AddressEntry?.DisplayType ?? 0;

        internal void Resolve()
        {
            if (AddressEntry != null)
            {
                return;
            }
            AddressEntry = _addressBook?.GAL.Find(Name) ?? (Name.Contains("@") ? new RDOAddressEntry(Name, Name) : null);
            if (AddressEntry != null)
            {
                Name = AddressEntry.Name;
            }
        }
    }
}
