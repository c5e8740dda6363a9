// Stand-in for the rest of Redemption's user properties that the add-in calls: a property by position or
// name, and deleting one from its message.
using System;
using System.Linq;
using OutlookHost;

namespace Redemption
{
    public partial class RDOUserProperties
    {
        /// <summary>The property at a 1-based position, or by name.</summary>
        public RDOUserProperty this[object Index]
        {
            get
            {
                if (Index is string name)
                {
                    return Find(name);
                }
                lock (List)
                {
                    return List[Convert.ToInt32(Index) - 1];
                }
            }
        }
    }

    public partial class RDOUserProperty
    {
        /// <summary>Removes the property from the message that has it.</summary>
        public void Delete()
        {
            var owner = MapiProfile.All.SelectMany(p => p.Stores)
                .SelectMany(s => s.IPMRootFolder.AllMessages())
                .Select(m => m.UserProperties)
                .FirstOrDefault(u => u.List.Contains(this));
            if (owner != null)
            {
                lock (owner.List)
                {
                    owner.List.Remove(this);
                }
            }
        }
    }

    public partial class RDOFolder
    {
        internal System.Collections.Generic.IEnumerable<RDOMail> AllMessages() => Items.Snapshot().Concat(Folders.List.SelectMany(f => f.AllMessages()));
    }
}
