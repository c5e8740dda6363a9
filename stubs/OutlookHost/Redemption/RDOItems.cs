// Stand-in for Redemption's RDOItems: the messages of an in-memory folder and their contents table.
using System.Collections.Generic;

namespace Redemption
{
    public partial class RDOItems
    {
        private readonly RDOFolder _folder;

        internal RDOItems(RDOFolder folder)
        {
            _folder = folder;
        }

        internal List<RDOMail> List { get; } = new List<RDOMail>();

        public int Count => List.Count;

        /// <summary>A new contents table over the folder's messages.</summary>
        public MAPITable MAPITable => new MAPITable(this);

        /// <summary>Creates a message of the given class (IPM.Note when omitted); meeting classes give an RDOMeetingItem.</summary>
        public RDOMail Add(object Type = null)
        {
            var messageClass = Type as string ?? "IPM.Note";
            var mail = messageClass.StartsWith("IPM.Schedule.Meeting", System.StringComparison.OrdinalIgnoreCase)
                ? new RDOMeetingItem(_folder)
                : new RDOMail(_folder);
            mail.MessageClass = messageClass;
            lock (List)
            {
                List.Add(mail);
            }
            return mail;
        }

        internal List<RDOMail> Snapshot()
        {
            lock (List)
            {
                return new List<RDOMail>(List);
            }
        }
    }
}
