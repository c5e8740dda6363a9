// Stand-in for a MAPI profile (what Outlook's NameSpace.MAPIOBJECT and a Redemption logon reach): the named
// profile with its message stores and accounts, held in memory. Outlook's main thread owns it, as a COM
// apartment owns its MAPI session.
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Redemption;

namespace OutlookHost
{
    public partial class MapiProfile
    {
        private static readonly List<MapiProfile> _profiles = new List<MapiProfile>();

        public MapiProfile(string name)
        {
            Name = name;
            OwnerThreadId = Thread.CurrentThread.ManagedThreadId;
            lock (_profiles)
            {
                _profiles.Add(this);
            }
        }

        public string Name { get; }

        public int OwnerThreadId { get; }

        public List<RDOStore> Stores { get; } = new List<RDOStore>();

        public List<RDOAccount> Accounts { get; } = new List<RDOAccount>();

        /// <summary>The profile a logon names, or null when no such profile exists.</summary>
        public static MapiProfile Find(string name)
        {
            lock (_profiles)
            {
                return _profiles.LastOrDefault(p => p.Name == name);
            }
        }
    }
}
