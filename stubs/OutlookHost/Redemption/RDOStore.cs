// Stand-in for Redemption's RDOStore: one message store held in memory, with its IPM root, the default
// folders a new mailbox has, and the store's named-property map.
using System;
using System.Collections.Generic;
using OutlookHost;

namespace Redemption
{
    public partial class RDOStore
    {
        private readonly Dictionary<rdoDefaultFolders, RDOFolder> _defaultFolders = new Dictionary<rdoDefaultFolders, RDOFolder>();
        private readonly List<string> _namedProps = new List<string>();
        private long _globalCounter;

        public RDOStore(string name)
        {
            Name = name;
            EntryID = "0000000038A1BB1005E5101AA1BB08002B2A56C2" + Guid.NewGuid().ToString("N").ToUpperInvariant();
            IPMRootFolder = new RDOFolder(this, null, "Top of Information Store", "IPM.Note");
            AddDefault(rdoDefaultFolders.olFolderDeletedItems, "Deleted Items", "IPM.Note");
            AddDefault(rdoDefaultFolders.olFolderInbox, "Inbox", "IPM.Note");
            AddDefault(rdoDefaultFolders.olFolderOutbox, "Outbox", "IPM.Note");
            AddDefault(rdoDefaultFolders.olFolderSentMail, "Sent Items", "IPM.Note");
            AddDefault(rdoDefaultFolders.olFolderDrafts, "Drafts", "IPM.Note");
            AddDefault(rdoDefaultFolders.olFolderCalendar, "Calendar", "IPM.Appointment");
            AddDefault(rdoDefaultFolders.olFolderContacts, "Contacts", "IPM.Contact");
            AddDefault(rdoDefaultFolders.olFolderTasks, "Tasks", "IPM.Task");
        }

        public string Name { get; }

        public string EntryID { get; }

        public RDOFolder IPMRootFolder { get; }

        public RDOFolder GetDefaultFolder(rdoDefaultFolders FolderType)
        {
            if (!_defaultFolders.TryGetValue(FolderType, out var folder))
            {
                throw new System.Runtime.InteropServices.COMException("Error in IMsgStore.OpenEntry: MAPI_E_NOT_FOUND", unchecked((int)0x8004010F));
            }
            return folder;
        }

        /// <summary>
        /// Returns the tag (type PT_UNSPECIFIED) of the named property, creating the mapping on first use as
        /// MAPI_CREATE does. Ids start at 0x8000 and are kept per store.
        /// </summary>
        public int GetIDsFromNames(string GUID, object ID)
        {
            var key = GUID.ToUpperInvariant() + "|" + ID;
            lock (_namedProps)
            {
                var index = _namedProps.IndexOf(key);
                if (index < 0)
                {
                    _namedProps.Add(key);
                    index = _namedProps.Count - 1;
                }
                return unchecked((0x8000 + index) << 16);
            }
        }

        /// <summary>The name a public-strings named property id stands for, or null.</summary>
        internal string NameOfPublicString(int propId)
        {
            lock (_namedProps)
            {
                var index = propId - 0x8000;
                if (index < 0 || index >= _namedProps.Count)
                {
                    return null;
                }
                var key = _namedProps[index];
                var prefix = PropTags.PS_PUBLIC_STRINGS.ToUpperInvariant() + "|";
                return key.StartsWith(prefix, StringComparison.Ordinal) ? key.Substring(prefix.Length) : null;
            }
        }

        /// <summary>The next of the store's global counters (6 bytes, in hex), which make its folders' source keys.</summary>
        internal string NextGlobalCounter() => System.Threading.Interlocked.Increment(ref _globalCounter).ToString("X12");

        internal RDOFolder FindFolder(string entryID) => IPMRootFolder.FindFolder(entryID);

        internal RDOMail FindMessage(string entryID) => IPMRootFolder.FindMessage(entryID);

        private void AddDefault(rdoDefaultFolders kind, string name, string messageClass)
        {
            var folder = new RDOFolder(this, IPMRootFolder, name, messageClass);
            IPMRootFolder.Folders.List.Add(folder);
            _defaultFolders[kind] = folder;
        }
    }
}
