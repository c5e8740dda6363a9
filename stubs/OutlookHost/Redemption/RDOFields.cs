// Stand-in for Redemption's indexed property Fields(name) (C# can't declare one, so it is a property that
// returns this indexer; VB's x.Fields("...") reads it the same way). Keys are DASL names or property tags;
// a tag and its proptag URL name the same property.
using System.Collections.Generic;
using OutlookHost;

namespace Redemption
{
    public partial class RDOFields
    {
        private readonly Dictionary<object, object> _values = new Dictionary<object, object>();

        public dynamic this[object PropTag]
        {
            get
            {
                lock (_values)
                {
                    return _values.TryGetValue(Key(PropTag), out var value) ? value : null;
                }
            }
            set
            {
                lock (_values)
                {
                    _values[Key(PropTag)] = value;
                }
            }
        }

        private static object Key(object name) => PropTags.TryParse(name, out var tag) ? (object)tag : name;
    }
}
