// Stand-in for Outlook's Application (_Application) and NameSpace: the running Outlook over one in-memory
// MAPI profile; the "MAPI" namespace opens its items by entry ID.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using OutlookHost;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial interface _Application
    {
        NameSpace GetNamespace(string Type);
    }

    public partial class Application : _Application
    {
        private readonly NameSpace _session;

        public Application(MapiProfile profile)
        {
            _session = new NameSpace(profile);
        }

        public NameSpace GetNamespace(string Type)
        {
            if (!string.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase))
            {
                throw new COMException("The operation failed.", unchecked((int)0x80004005));
            }
            return _session;
        }
    }

    public partial class NameSpace
    {
        private readonly MapiProfile _profile;

        internal NameSpace(MapiProfile profile)
        {
            _profile = profile;
        }

        /// <summary>The profile's MAPI session, as Redemption's MAPIOBJECT takes it.</summary>
        public object MAPIOBJECT => _profile;

        /// <summary>Opens a message as a MailItem, or a MeetingItem for a meeting message.</summary>
        public dynamic GetItemFromID(string EntryIDItem, object EntryIDStore = null)
        {
            var message = _profile.Stores
                .Where(s => EntryIDStore == null || s.EntryID == (string)EntryIDStore)
                .Select(s => s.FindMessage(EntryIDItem))
                .FirstOrDefault(m => m != null);
            if (message == null)
            {
                throw new COMException("The attempted operation failed.  An object could not be found.", unchecked((int)0x8004010F));
            }
            if (message is RDOMeetingItem meeting)
            {
                return new MeetingItem(meeting);
            }
            return new MailItem(message);
        }
    }
}
