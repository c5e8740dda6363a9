// Adapter: the OpenMcdf 2.x calls this part is written against (CompoundFile, CFStorage, CFStream,
// CFItem), over the OpenMcdf 3.x package, the only version served.
using System;
using System.IO;

namespace OpenMcdf
{
    public class CompoundFile
    {
        public CFStorage RootStorage { get; }

        public CompoundFile(Stream stream)
        {
            // Rewinds the stream before opening, so a stream that was already read still parses
            // from its header. Setting Position throws on a stream that cannot seek. LeaveOpen
            // leaves closing the stream to the caller.
            stream.Position = 0;
            RootStorage = new CFStorage(OpenMcdf.RootStorage.Open(stream, StorageModeFlags.LeaveOpen));
        }
    }

    public abstract class CFItem
    {
        public string Name { get; }

        protected CFItem(string name)
        {
            Name = name;
        }
    }

    public class CFStorage : CFItem
    {
        private readonly Storage storage;

        /// <summary>
        /// The item name comes from the wrapped storage's entry info.
        /// </summary>
        public CFStorage(Storage storage) : base(storage.EntryInfo.Name)
        {
            this.storage = storage;
        }

        public CFStream GetStream(string name)
        {
            // Nothing is looked up here, so a missing name only fails when GetData opens it.
            return new CFStream(storage, name);
        }

        public void VisitEntries(Action<CFItem> action, bool recursive)
        {
            foreach (EntryInfo entry in storage.EnumerateEntries())
            {
                if (entry.Type == EntryType.Storage)
                {
                    // Storages are reported before their contents. Each visit opens a new wrapper
                    // for each child storage.
                    var child = new CFStorage(storage.OpenStorage(entry.Name));
                    action(child);
                    if (recursive)
                    {
                        child.VisitEntries(action, true);
                    }
                }
                else
                {
                    // Any entry that is not a storage is treated as a stream. It keeps the current
                    // storage as its parent, so GetData can later open it by name.
                    action(new CFStream(storage, entry.Name));
                }
            }
        }
    }

    public class CFStream : CFItem
    {
        private readonly Storage parent;

        public CFStream(Storage parent, string name) : base(name)
        {
            this.parent = parent;
        }

        public byte[] GetData()
        {
            // Opens the stream again on every call and copies it whole into memory. Each call
            // rereads the stream and returns a new array.
            using (var stream = parent.OpenStream(Name))
            using (var memoryStream = new MemoryStream())
            {
                stream.CopyTo(memoryStream);
                return memoryStream.ToArray();
            }
        }
    }
}
