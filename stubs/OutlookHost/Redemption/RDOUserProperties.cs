// Stand-in for Redemption's RDOUserProperties and RDOUserProperty: the user-defined properties of an
// in-memory message, found by name without regard to case as Outlook does.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Redemption
{
    public partial class RDOUserProperties : IEnumerable
    {
        internal List<RDOUserProperty> List { get; } = new List<RDOUserProperty>();

        public int Count => List.Count;

        /// <summary>
        /// AddToFolderFields and DisplayFormat are ignored here, so unlike Redemption no folder
        /// field is ever defined for the property.
        /// </summary>
        public RDOUserProperty Add(string Name, rdoUserPropertyType Type, object AddToFolderFields = null, object DisplayFormat = null)
        {
            lock (List)
            {
                List.RemoveAll(p => Matches(p, Name));
                var property = new RDOUserProperty(Name, Type);
                List.Add(property);
                return property;
            }
        }

        public RDOUserProperty Find(string Name, object Custom = null)
        {
            lock (List)
            {
                return List.Find(p => Matches(p, Name));
            }
        }

        public void Remove(string Name)
        {
            lock (List)
            {
                List.RemoveAll(p => Matches(p, Name));
            }
        }

        public IEnumerator GetEnumerator()
        {
            lock (List)
            {
                return new List<RDOUserProperty>(List).GetEnumerator();
            }
        }

        private static bool Matches(RDOUserProperty p, string name) => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase);
    }

    public partial class RDOUserProperty
    {
        internal RDOUserProperty(string name, rdoUserPropertyType type)
        {
            Name = name;
            Type = type;
        }

        public string Name { get; }

        public rdoUserPropertyType Type { get; }

        public dynamic Value { get; set; }

        public bool Printable { get; set; } = true;
    }
}
