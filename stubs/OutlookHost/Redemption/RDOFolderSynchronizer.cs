// Stand-in for Redemption's Exchange incremental change synchronization (RDOFolderSynchronizer and its
// collections): a folder reports the messages, or the subfolders, that are new or changed since the state
// in the sync data it is given, and hands back the new state. The sync data is the checkpoint time and,
// for folders, the entry IDs known then (so deleted folders are reported too).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ADODB;
using OutlookHost;

namespace Redemption
{
    public enum rdoSyncKind
    {
        sdkNewOrChangedItem = 1
    }

    public enum rdoSyncFolderKind
    {
        sfkNewOrChanged = 1,
        sfkDeleted = 2
    }

    public enum rdoSyncMessageKind
    {
        smkNewOrUpdated = 1
    }

    public partial interface IRDOFolderSynchronizer
    {
        List<int> IncludeSyncProperties { get; }

        RDOSyncMessagesCollection SyncItems(object SyncData = null, object Filter = null);
    }

    public partial class RDOFolderSynchronizer : IRDOFolderSynchronizer
    {
        private readonly RDOFolder _folder;

        internal RDOFolderSynchronizer(RDOFolder folder)
        {
            _folder = folder;
        }

        /// <summary>The property tags to report (the stand-in's items carry all their properties anyway).</summary>
        public List<int> IncludeSyncProperties { get; } = new List<int>();

        /// <summary>The folder's messages modified since the checkpoint, that match the SQL condition Filter.</summary>
        public RDOSyncMessagesCollection SyncItems(object SyncData = null, object Filter = null)
        {
            var now = DateTime.UtcNow;
            var since = Checkpoint(SyncData as string);
            IEnumerable<RDOMail> messages = _folder.Items.Snapshot().Where(m => m.LastModificationTime > since);
            if (Filter is string condition && !string.IsNullOrWhiteSpace(condition))
            {
                var list = messages.ToList();
                Recordset rs = MapiSql.Execute("SELECT EntryID FROM Folder WHERE " + condition, list);
                var ids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                while (!rs.EOF)
                {
                    ids.Add((string)rs.Fields["EntryID"].Value);
                    rs.MoveNext();
                }
                messages = list.Where(m => ids.Contains(m.EntryID));
            }
            var items = messages.Select(m => new RDOSyncMessageItem(m, m.CreationTime > since)).ToList();
            return new RDOSyncMessagesCollection(items, now.Ticks.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>The subfolders (at any depth) that are new since the checkpoint, and those gone since.</summary>
        public RDOSyncFoldersCollection SyncFolders(object SyncData = null, object Filter = null)
        {
            var known = new HashSet<string>();
            var parts = (SyncData as string ?? "").Split('|');
            if (parts.Length > 1)
            {
                known.UnionWith(parts[1].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
            }
            var now = new List<RDOFolder>();
            Collect(_folder, now);
            var items = now.Where(f => !known.Contains(f.EntryID)).Select(f => new RDOSyncFolderItem(f.EntryID, rdoSyncFolderKind.sfkNewOrChanged)).ToList();
            items.AddRange(known.Except(now.Select(f => f.EntryID)).Select(id => new RDOSyncFolderItem(id, rdoSyncFolderKind.sfkDeleted)));
            var data = DateTime.UtcNow.Ticks.ToString(CultureInfo.InvariantCulture) + "|" + string.Join(",", now.Select(f => f.EntryID));
            return new RDOSyncFoldersCollection(items, data);
        }

        private static void Collect(RDOFolder folder, List<RDOFolder> into)
        {
            foreach (var child in folder.Folders.List)
            {
                into.Add(child);
                Collect(child, into);
            }
        }

        private static DateTime Checkpoint(string syncData)
        {
            var ticks = (syncData ?? "").Split('|')[0];
            return long.TryParse(ticks, NumberStyles.Integer, CultureInfo.InvariantCulture, out var t) ? new DateTime(t, DateTimeKind.Utc) : DateTime.MinValue;
        }
    }

    public partial class RDOSyncMessagesCollection
    {
        private readonly List<RDOSyncMessageItem> _items;

        internal RDOSyncMessagesCollection(List<RDOSyncMessageItem> items, string syncData)
        {
            _items = items;
            SyncData = syncData;
        }

        public int Count => _items.Count;

        /// <summary>The change at a 1-based position.</summary>
        public RDOSyncMessageItem this[object Index] => _items[Convert.ToInt32(Index) - 1];

        /// <summary>The state after these changes, to pass to the next SyncItems.</summary>
        public string SyncData { get; }
    }

    public partial interface IRDOSyncMessageItem
    {
        string EntryID { get; }

        RDOMail Item { get; }
    }

    public partial class RDOSyncMessageItem : IRDOSyncMessageItem
    {
        internal RDOSyncMessageItem(RDOMail message, bool isNew)
        {
            Item = message;
            IsNewMessage = isNew;
            LastModificationTime = message.LastModificationTime;
        }

        public rdoSyncKind Kind => rdoSyncKind.sdkNewOrChangedItem;

        public bool IsNewMessage { get; }

        public DateTime LastModificationTime { get; }

        public string EntryID => Item.EntryID;

        public RDOMail Item { get; }
    }

    public partial class RDOSyncFoldersCollection
    {
        private readonly List<RDOSyncFolderItem> _items;

        internal RDOSyncFoldersCollection(List<RDOSyncFolderItem> items, string syncData)
        {
            _items = items;
            SyncData = syncData;
        }

        public int Count => _items.Count;

        /// <summary>The change at a 1-based position.</summary>
        public RDOSyncFolderItem this[object Index] => _items[Convert.ToInt32(Index) - 1];

        public string SyncData { get; }
    }

    /// <summary>A changed folder: its entry ID, and its source key (the 22 bytes after the folder type in an Exchange entry ID).</summary>
    public partial class RDOSyncFolderItem
    {
        internal RDOSyncFolderItem(string entryID, rdoSyncFolderKind kind)
        {
            EntryID = entryID;
            Kind = kind;
        }

        public string EntryID { get; }

        public string SourceKey => EntryID.Length >= 88 ? EntryID.Substring(44, 44) : EntryID;

        public rdoSyncFolderKind Kind { get; }
    }
}
