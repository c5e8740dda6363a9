// Stand-in for Redemption's RDOFolders.Item with a folder name: the subfolder of that name (ignoring case),
// or Nothing.
using System;

namespace Redemption
{
    public partial class RDOFolders
    {
        public RDOFolder this[string Name] => List.Find(f => string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase));
    }
}
