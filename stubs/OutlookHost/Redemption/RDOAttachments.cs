// Stand-in for Redemption's RDOAttachments and RDOAttachment: the attachments of an in-memory message,
// each holding its file's bytes.
using System;
using System.Collections.Generic;
using System.IO;

namespace Redemption
{
    public partial class RDOAttachments
    {
        internal List<RDOAttachment> List { get; } = new List<RDOAttachment>();

        public int Count => List.Count;

        /// <summary>The attachment at a 1-based position.</summary>
        public RDOAttachment this[object Index] => List[Convert.ToInt32(Index) - 1];

        /// <summary>Attaches a file (Source is its path) or another message (an RDOMail, attached as its subject).</summary>
        public RDOAttachment Add(object Source, object Type = null, object Position = null, object DisplayName = null)
        {
            RDOAttachment attachment;
            if (Source is RDOMail mail)
            {
                attachment = new RDOAttachment(mail.Subject + ".msg", System.Text.Encoding.UTF8.GetBytes(mail.Body ?? ""));
            }
            else
            {
                var path = (string)Source;
                attachment = new RDOAttachment(Path.GetFileName(path), File.ReadAllBytes(path));
            }
            if (DisplayName is string name)
            {
                attachment.DisplayName = name;
            }
            List.Add(attachment);
            return attachment;
        }
    }

    public partial class RDOAttachment
    {
        internal RDOAttachment(string fileName, byte[] data)
        {
            FileName = DisplayName = fileName;
            AsArray = data;
        }

        public string FileName { get; }

        public string DisplayName { get; set; }

        public int Size => AsArray.Length;

        /// <summary>The attachment's data.</summary>
        public byte[] AsArray { get; }

        /// <summary>The attachment's other MAPI properties by tag.</summary>
        public RDOFields Fields { get; } = new RDOFields();

        /// <summary>The attachment's MAPI property (its default member, as Fields).</summary>
        public dynamic this[object PropTag]
        {
            get => Fields[PropTag];
            set => Fields[PropTag] = value;
        }
    }
}
