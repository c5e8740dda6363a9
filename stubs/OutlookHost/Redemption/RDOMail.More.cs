// Stand-in for the rest of Redemption's RDOMail that the add-in calls: sender and on-behalf-of, recipients,
// attachments, the message's other MAPI properties (Fields), and sending, moving, deleting and saving a
// message of the in-memory store, with the item events Redemption raises for them.
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using OutlookHost;

namespace Redemption
{
    public partial interface IRDOMail
    {
        RDOStore Store { get; }
    }

    public delegate void IRDOMailEvents_OnMovedExEventHandler(string OldParentEntryID, string NewParentEntryID);

    public partial class RDOMail : IRDOMail
    {
        private RDOMailFields _fields;
        private RDORecipients _recipients;
        private RDOAttachments _attachments = new RDOAttachments();

        private Action _onModified;
        private SynchronizationContext _onModifiedContext;

        /// <summary>Raised after a save through the message loop of the thread that hooked it, as MAPI notifications are.</summary>
        public event Action OnModified
        {
            add
            {
                _onModifiedContext = SynchronizationContext.Current;
                _onModified += value;
            }
            remove => _onModified -= value;
        }

        public event Action OnDeleted;
        public event IRDOMailEvents_OnMovedExEventHandler OnMovedEx;

        /// <summary>The message's MAPI properties by tag or DASL name (also its default member).</summary>
        public RDOMailFields Fields => LazyInitializer.EnsureInitialized(ref _fields, () => new RDOMailFields(this));

        public dynamic this[object PropTag]
        {
            get => Fields[PropTag];
            set => Fields[PropTag] = value;
        }

        public RDORecipients Recipients => LazyInitializer.EnsureInitialized(ref _recipients, () => new RDORecipients(this));

        /// <summary>The To recipients' names, separated by ";"; setting it replaces them.</summary>
        public string To
        {
            get => string.Join(";", Recipients.List.Where(r => r.Type == 1).Select(r => r.Name));
            set
            {
                Recipients.List.RemoveAll(r => r.Type == 1);
                foreach (var name in (value ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    Recipients.Add(name.Trim());
                }
            }
        }

        public RDORecipients ReplyRecipients { get; } = new RDORecipients(null);

        public RDOAttachments Attachments => _attachments;

        public string HTMLBody { get; set; }

        public int BodyFormat { get; set; } = 1;

        public bool Sent { get; set; }

        public bool Submitted { get; private set; }

        public bool DeleteAfterSubmit { get; set; }

        public RDOAccount Account { get; set; }

        public RDOAddressEntry Sender { get; set; }

        public string SenderName => Sender?.Name;

        public string SenderEmailAddress => Sender?.Address;

        public string SenderEmailType => Sender?.Type;

        public RDOAddressEntry SentOnBehalfOf { get; set; }

        public string SentOnBehalfOfName => SentOnBehalfOf?.Name;

        public string SentOnBehalfOfEmailAddress => SentOnBehalfOf?.Address;

        public string SentOnBehalfOfEmailType => SentOnBehalfOf?.Type;

        public string ReceivedByName { get; set; }

        /// <summary>The values of the named properties, in order (Nothing for an absent one).</summary>
        public object[] GetProps(object PropTags) => ((object[])PropTags).Select(t => (object)Fields[t]).ToArray();

        /// <summary>
        /// Submits the message: it is sent now, from its account's user (else the profile's), and lands in the
        /// store's Sent Items, unless DeleteAfterSubmit.
        /// </summary>
        public void Send()
        {
            Submitted = true;
            Sent = true;
            SentOn = DateTime.UtcNow;
            if (Sender == null)
            {
                Sender = Account?.CurrentUser ?? Store.Profile?.CurrentUser;
            }
            if (DeleteAfterSubmit)
            {
                Delete();
            }
            else
            {
                Move(Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail));
            }
        }

        /// <summary>Moves the message to the folder; the moved message has a new entry ID, as in an Exchange store.</summary>
        public RDOMail Move(RDOFolder DestFolder)
        {
            var moved = DestFolder.Items.Add(MessageClass);
            CopyTo(moved);
            var oldParent = Parent.EntryID;
            Remove();
            DestFolder.RaiseMessageAdded(moved);
            OnMovedEx?.Invoke(oldParent, DestFolder.EntryID);
            return moved;
        }

        /// <summary>Deletes the message, or with dfMoveToDeletedItems moves it to the store's Deleted Items.</summary>
        public void Delete(object DeleteFlags = null)
        {
            if (DeleteFlags is redDeleteFlags flags && flags == redDeleteFlags.dfMoveToDeletedItems)
            {
                Move(Store.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems));
                return;
            }
            Remove();
            OnDeleted?.Invoke();
        }

        /// <summary>Writes the message as an RFC 822 text (every save type gives this form here).</summary>
        public void SaveAs(string Path, object Type = null)
        {
            var text = new StringBuilder();
            text.Append("From: ").Append(Sender?.Address).Append("\r\n");
            text.Append("To: ").Append(string.Join(", ", Recipients.List.Select(r => r.Address))).Append("\r\n");
            text.Append("Subject: ").Append(Subject).Append("\r\n");
            if (SentOn != DateTime.MinValue)
            {
                text.Append("Date: ").Append(SentOn.ToString("r")).Append("\r\n");
            }
            text.Append("\r\n").Append(Body);
            File.WriteAllText(Path, text.ToString());
        }

        internal void RaiseModified()
        {
            var context = _onModifiedContext;
            if (context != null)
            {
                context.Post(_ => _onModified?.Invoke(), null);
            }
            else
            {
                _onModified?.Invoke();
            }
        }

        private void Remove()
        {
            lock (Parent.Items.List)
            {
                Parent.Items.List.Remove(this);
            }
            Parent.RaiseMessageRemoved(this);
        }

        private void CopyTo(RDOMail target)
        {
            target.Subject = Subject;
            target.Body = Body;
            target.HTMLBody = HTMLBody;
            target.BodyFormat = BodyFormat;
            target.SentOn = SentOn;
            target.ReceivedTime = ReceivedTime;
            target.Sent = Sent;
            target.Submitted = Submitted;
            target.Sender = Sender;
            target.SentOnBehalfOf = SentOnBehalfOf;
            target.ReceivedByName = ReceivedByName;
            target.Account = Account;
            target._saved = _saved;
            foreach (RDOUserProperty p in UserProperties)
            {
                target.UserProperties.Add(p.Name, p.Type).Value = p.Value;
            }
            foreach (var r in Recipients.List)
            {
                target.Recipients.Add(r.Address).Type = r.Type;
            }
            target._attachments = _attachments;
            _fields?.CopyTo(target.Fields);
        }
    }

    /// <summary>
    /// A message's MAPI properties: the ones the message models (subject, body, dates, entry IDs...) read
    /// through it, named properties of the public-strings set are its user properties; any other tag or
    /// DASL name is kept here. Tags and their proptag URLs name one property.
    /// </summary>
    public class RDOMailFields
    {
        private readonly RDOMail _mail;
        private readonly System.Collections.Generic.Dictionary<object, object> _values = new System.Collections.Generic.Dictionary<object, object>();

        internal RDOMailFields(RDOMail mail)
        {
            _mail = mail;
        }

        public dynamic this[object PropTag]
        {
            get
            {
                var userProperty = UserPropertyName(PropTag);
                if (userProperty != null)
                {
                    return _mail.UserProperties.Find(userProperty)?.Value;
                }
                if (PropTags.TryParse(PropTag, out var tag))
                {
                    var value = _mail.GetProp(tag) ?? Modelled((int)((uint)tag >> 16));
                    if (value != null)
                    {
                        return value;
                    }
                }
                lock (_values)
                {
                    return _values.TryGetValue(Key(PropTag), out var stored) ? stored : null;
                }
            }
            set
            {
                var userProperty = UserPropertyName(PropTag);
                if (userProperty != null)
                {
                    (_mail.UserProperties.Find(userProperty) ?? _mail.UserProperties.Add(userProperty, rdoUserPropertyType.olText)).Value = value;
                    return;
                }
                if (PropTags.TryParse(PropTag, out var tag))
                {
                    switch ((int)((uint)tag >> 16))
                    {
                        case 0x001A:
                            _mail.MessageClass = (string)value;
                            return;
                        case 0x0037:
                            _mail.Subject = (string)value;
                            return;
                        case 0x1000:
                            _mail.Body = (string)value;
                            return;
                    }
                }
                lock (_values)
                {
                    _values[Key(PropTag)] = value;
                }
            }
        }

        /// <summary>The sender, on-behalf-of, creator and search-key properties, from what the message models.</summary>
        private object Modelled(int propId)
        {
            switch (propId)
            {
                case 0x0042:
                    return _mail.SentOnBehalfOfName;
                case 0x0065:
                    return _mail.SentOnBehalfOfEmailAddress;
                case 0x0C1A:
                    return _mail.SenderName;
                case 0x0C1E:
                    return _mail.SenderEmailType;
                case 0x0C1F:
                    return _mail.SenderEmailAddress;
                case 0x5D01:
                    return _mail.Sender?.SMTPAddress;
                case 0x5D0A:
                case 0x5D0B:
                    return _mail.Store.Profile?.CurrentUser?.SMTPAddress;
                case 0x300B:
                    lock (_values)
                    {
                        if (!_values.TryGetValue((uint)propId, out var key))
                        {
                            _values[(uint)propId] = key = Guid.NewGuid().ToByteArray();
                        }
                        return key;
                    }
            }
            return null;
        }

        internal void CopyTo(RDOMailFields target)
        {
            lock (_values)
            {
                foreach (var pair in _values)
                {
                    target._values[pair.Key] = pair.Value;
                }
            }
        }

        /// <summary>The user property a DASL name of the public-strings set names ("…/mapi/string/{00020329-…}/Name[/type]"), or null.</summary>
        private static string UserPropertyName(object name)
        {
            var prefix = "http://schemas.microsoft.com/mapi/string/" + PropTags.PS_PUBLIC_STRINGS + "/";
            var s = name as string;
            if (s == null || !s.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            {
                return null;
            }
            return s.Substring(prefix.Length).Split('/')[0];
        }

        /// <summary>Tags are kept by property id, so a tag of another type (…001E/…001F) names the same property.</summary>
        private static object Key(object name) => PropTags.TryParse(name, out var tag) ? (object)((uint)tag >> 16) : name;
    }
}
