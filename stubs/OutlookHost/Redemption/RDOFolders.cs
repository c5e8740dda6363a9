// Stand-in for Redemption's RDOFolders: the subfolders of an in-memory folder, indexed from 1.
using System.Collections.Generic;

namespace Redemption
{
    public partial class RDOFolders
    {
        private readonly RDOFolder _parent;

        internal RDOFolders(RDOFolder parent)
        {
            _parent = parent;
        }

        internal List<RDOFolder> List { get; } = new List<RDOFolder>();

        public int Count => List.Count;

        public RDOFolder this[object Index] => List[(int)Index - 1];

        /// <summary>Creates a subfolder; Type is its default message class (IPM.Note when omitted).</summary>
        public RDOFolder Add(string Name, object Type = null)
        {
            var folder = new RDOFolder(_parent.Store, _parent, Name, Type as string ?? "IPM.Note");
            List.Add(folder);
            FolderAdded?.Invoke(folder);
            return folder;
        }

        /// <summary>A subfolder was created (for the stand-in Outlook runner, which watches it too).</summary>
        public event System.Action<RDOFolder> FolderAdded;
    }
}
