// Stand-in for the rest of Redemption's folder objects that the add-in calls: RDOFolder2 (the interface
// every folder has here), the folder's path, kind, store and user fields, and its Exchange synchronizer.
using System.Threading;

namespace Redemption
{
    public enum rdoFolderKind
    {
        fkGeneric = 1,
        fkSearch = 2
    }

    public partial interface RDOFolder2
    {
        string Name { get; set; }
        string EntryID { get; }
        string StoreID { get; }
        string FolderPath { get; }
        string DefaultMessageClass { get; }
        RDOItems Items { get; }
        RDOFields Fields { get; }
        RDOFolderFields FolderFields { get; }
        RDOFolderSynchronizer ExchangeSynchronizer { get; }
        dynamic this[object PropTag] { get; set; }
    }

    public partial class RDOFolder : RDOFolder2
    {
        private RDOFolderFields _folderFields;
        private RDOFolderSynchronizer _synchronizer;

        /// <summary>The folder's MAPI property (its default member, as Fields).</summary>
        public dynamic this[object PropTag]
        {
            get => Fields[PropTag];
            set => Fields[PropTag] = value;
        }

        public string StoreID => Store.EntryID;

        /// <summary>\\Store name\Folder\Subfolder.</summary>
        public string FolderPath => Parent == null ? "\\\\" + Store.Name : Parent.FolderPath + "\\" + Name;

        public rdoFolderKind FolderKind => Store.SearchRootFolder == this || Parent == Store.SearchRootFolder ? rdoFolderKind.fkSearch : rdoFolderKind.fkGeneric;

        public RDOFolderFields FolderFields => LazyInitializer.EnsureInitialized(ref _folderFields);

        public RDOFolderSynchronizer ExchangeSynchronizer => LazyInitializer.EnsureInitialized(ref _synchronizer, () => new RDOFolderSynchronizer(this));
    }

    /// <summary>The user fields defined on a folder.</summary>
    public partial class RDOFolderFields
    {
        internal System.Collections.Generic.List<RDOFolderField> List { get; } = new System.Collections.Generic.List<RDOFolderField>();

        public RDOFolderField Add(string Name, rdoUserPropertyType Type, object GUID = null)
        {
            var field = new RDOFolderField(Name, Type);
            List.Add(field);
            return field;
        }
    }

    public partial class RDOFolderField
    {
        internal RDOFolderField(string name, rdoUserPropertyType type)
        {
            Name = name;
            Type = type;
        }

        public string Name { get; }

        public rdoUserPropertyType Type { get; }
    }
}

namespace Redemption
{
    public partial class RDOFolder
    {
        /// <summary>A message came into the folder (delivered, moved or sent there).</summary>
        public event System.Action<RDOMail> MessageAdded;

        /// <summary>A message of the folder was saved.</summary>
        public event System.Action<RDOMail> MessageChanged;

        /// <summary>A message left the folder (moved or deleted).</summary>
        public event System.Action<RDOMail> MessageRemoved;

        public void RaiseMessageAdded(RDOMail message) => MessageAdded?.Invoke(message);

        /// <summary>The message was saved: the folder's and the message's handlers hear of it.</summary>
        public void RaiseMessageChanged(RDOMail message)
        {
            MessageChanged?.Invoke(message);
            message.RaiseModified();
        }

        internal void RaiseMessageRemoved(RDOMail message) => MessageRemoved?.Invoke(message);
    }
}
