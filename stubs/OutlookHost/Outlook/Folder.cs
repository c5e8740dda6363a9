// Stand-in for Outlook's folders and their items (MAPIFolder, Folder, Folders, _Items, Items): views of a
// folder of the in-memory store. A folder's Items is one object per folder, so the ItemAdd, ItemChange and
// ItemRemove handlers hooked on it hear every message added to, saved in or taken out of the folder.
using System;
using System.Collections;
using System.Linq;
using System.Runtime.CompilerServices;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ItemsEvents_ItemAddEventHandler(object Item);
    public delegate void ItemsEvents_ItemChangeEventHandler(object Item);
    public delegate void ItemsEvents_ItemRemoveEventHandler();

    public partial class MAPIFolder
    {
        internal MAPIFolder(RDOFolder folder)
        {
            Folder = folder;
        }

        internal RDOFolder Folder { get; }

        public string EntryID => Folder.EntryID;

        public string StoreID => Folder.StoreID;

        public string Name => Folder.Name;

        public string FolderPath => Folder.FolderPath;

        public object Parent => Folder.Parent == null ? null : (object)Wrap(Folder.Parent);

        public Items Items => Items.Of(Folder);

        public Store Store => new Store(Folder.Store);

        public Folders Folders => new Folders(Folder);

        internal static Folder Wrap(RDOFolder folder) => folder == null ? null : new Folder(folder);

        /// <summary>The Outlook item for a message: a MeetingItem, an AppointmentItem or a MailItem.</summary>
        internal static object WrapItem(RDOMail message)
        {
            switch (message)
            {
                case null:
                    return null;
                case RDOMeetingItem meeting:
                    return new MeetingItem(meeting);
                case RDOAppointmentItem appointment:
                    return new AppointmentItem(appointment);
                default:
                    return new MailItem(message);
            }
        }
    }

    public partial class Folder : MAPIFolder
    {
        internal Folder(RDOFolder folder) : base(folder)
        {
        }
    }

    public partial class Folders : IEnumerable
    {
        private readonly RDOFolder _parent;

        internal Folders(RDOFolder parent)
        {
            _parent = parent;
        }

        public int Count => _parent.Folders.Count;

        /// <summary>The subfolder at a 1-based position, or by name.</summary>
        public Folder this[object Index] => MAPIFolder.Wrap(Index is string name ? _parent.Folders[name] : _parent.Folders[Convert.ToInt32(Index)]);

        public IEnumerator GetEnumerator() => _parent.Folders.List.Select(MAPIFolder.Wrap).ToList().GetEnumerator();
    }

    public partial interface _Items : IEnumerable
    {
        int Count { get; }
    }

    public partial class Items : _Items
    {
        private static readonly ConditionalWeakTable<RDOFolder, Items> _byFolder = new ConditionalWeakTable<RDOFolder, Items>();
        private readonly RDOFolder _folder;

        private Items(RDOFolder folder)
        {
            _folder = folder;
            folder.MessageAdded += m => ItemAdd?.Invoke(MAPIFolder.WrapItem(m));
            folder.MessageChanged += m => ItemChange?.Invoke(MAPIFolder.WrapItem(m));
            folder.MessageRemoved += m => ItemRemove?.Invoke();
        }

        public event ItemsEvents_ItemAddEventHandler ItemAdd;
        public event ItemsEvents_ItemChangeEventHandler ItemChange;
        public event ItemsEvents_ItemRemoveEventHandler ItemRemove;

        public int Count => _folder.Items.Count;

        /// <summary>The item at a 1-based position.</summary>
        public object this[object Index] => MAPIFolder.WrapItem(_folder.Items[Index]);

        public IEnumerator GetEnumerator() => _folder.Items.Snapshot().Select(MAPIFolder.WrapItem).ToList().GetEnumerator();

        internal static Items Of(RDOFolder folder) => _byFolder.GetValue(folder, f => new Items(f));
    }

    /// <summary>A message store of the profile.</summary>
    public partial class Store
    {
        private readonly RDOStore _store;

        internal Store(RDOStore store)
        {
            _store = store;
        }

        public string DisplayName => _store.Name;

        public string StoreID => _store.EntryID;

        public MAPIFolder GetRootFolder() => MAPIFolder.Wrap(_store.IPMRootFolder);
    }
}
