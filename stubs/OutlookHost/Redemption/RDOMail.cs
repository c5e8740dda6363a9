// Stand-in for Redemption's RDOMail: one message of an in-memory folder. Its user properties are named
// properties of the public-strings set, so a property tag from GetIDsFromNames reaches them.
// Dates left at DateTime.MinValue are absent properties.
using System;
using OutlookHost;

namespace Redemption
{
    public partial class RDOMail
    {
        private bool _saved;

        internal RDOMail(RDOFolder folder)
        {
            Parent = folder;
            EntryID = "00000000" + Guid.NewGuid().ToString("N").ToUpperInvariant() + Guid.NewGuid().ToString("N").ToUpperInvariant();
            CreationTime = LastModificationTime = DateTime.UtcNow;
            UserProperties = new RDOUserProperties();
        }

        public string EntryID { get; }

        public RDOFolder Parent { get; }

        public RDOStore Store => Parent.Store;

        public string MessageClass { get; set; }

        public string Subject { get; set; }

        public string Body { get; set; }

        public DateTime SentOn { get; set; }

        public DateTime ReceivedTime { get; set; }

        public DateTime CreationTime { get; }

        public DateTime LastModificationTime { get; private set; }

        public RDOUserProperties UserProperties { get; }

        public int GetIDsFromNames(string GUID, object ID) => Store.GetIDsFromNames(GUID, ID);

        /// <summary>
        /// Saves the message. Its first save makes it (whoever adds it raises ItemAdd); a later one raises
        /// OnModified and its folder's ItemChange, as a saved item does.
        /// </summary>
        public void Save()
        {
            LastModificationTime = DateTime.UtcNow;
            if (_saved)
            {
                Parent.RaiseMessageChanged(this);
            }
            _saved = true;
        }

        /// <summary>The value of a MAPI property by tag (binary ones as byte[]), or null when absent.</summary>
        internal object GetProp(int tag)
        {
            var id = (int)((uint)tag >> 16);
            switch (id)
            {
                case 0x001A: return MessageClass;
                case 0x0037: return Subject;
                case 0x1000: return Body;
                case 0x0039: return Date(SentOn);
                case 0x0E06: return Date(ReceivedTime);
                case 0x3007: return CreationTime;
                case 0x3008: return LastModificationTime;
                case 0x0FFF: return PropTags.FromHex(EntryID);
                case 0x0FFB: return PropTags.FromHex(Store.EntryID);
            }
            if (id >= 0x8000)
            {
                var name = Store.NameOfPublicString(id);
                return name == null ? null : (object)UserProperties.Find(name)?.Value;
            }
            return null;
        }

        private static object Date(DateTime value) => value == DateTime.MinValue ? (object)null : value;
    }
}
