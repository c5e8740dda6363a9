// Stand-in for Redemption's RDOFolder: a folder of an in-memory store with its subfolders, its messages and
// its own MAPI properties (Fields).
using System;
using System.Collections.Generic;

namespace Redemption
{
    public partial class RDOFolder
    {
        internal RDOFolder(RDOStore store, RDOFolder parent, string name, string defaultMessageClass)
        {
            Store = store;
            Parent = parent;
            Name = name;
            DefaultMessageClass = defaultMessageClass;
            // Exchange's shape: flags, the store's UID, folder type 1, then the folder's source key (the store's
            // replica GUID and a global counter) and a pad.
            EntryID = "00000000" + store.EntryID.Substring(40) + "0100" + store.EntryID.Substring(40) + store.NextGlobalCounter() + "0000";
            Folders = new RDOFolders(this);
            Items = new RDOItems(this);
        }

        public string Name { get; set; }

        public string EntryID { get; }

        public string DefaultMessageClass { get; }

        public RDOStore Store { get; }

        public RDOFolder Parent { get; }

        public RDOFolders Folders { get; }

        public RDOItems Items { get; }

        /// <summary>The folder's MAPI properties by DASL name or tag; a missing one reads as null.</summary>
        public RDOFields Fields { get; } = new RDOFields();

        internal RDOFolder FindFolder(string entryID)
        {
            if (EntryID == entryID)
            {
                return this;
            }
            foreach (var child in Folders.List)
            {
                var found = child.FindFolder(entryID);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        internal RDOMail FindMessage(string entryID)
        {
            lock (Items.List)
            {
                var mail = Items.List.Find(m => m.EntryID == entryID);
                if (mail != null)
                {
                    return mail;
                }
            }
            foreach (var child in Folders.List)
            {
                var found = child.FindMessage(entryID);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }
    }
}
