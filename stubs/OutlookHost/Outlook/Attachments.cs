// Stand-in for Outlook's attachments (Attachments, Attachment): views of the message's attachments.
using System;
using System.Collections;
using System.Linq;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class Attachments : IEnumerable
    {
        private readonly RDOAttachments _attachments;

        internal Attachments(RDOAttachments attachments)
        {
            _attachments = attachments;
        }

        public int Count => _attachments.Count;

        /// <summary>The attachment at a 1-based position.</summary>
        public Attachment this[object Index] => new Attachment(_attachments[Index], this);

        public Attachment Add(object Source, object Type = null, object Position = null, object DisplayName = null) =>
            new Attachment(_attachments.Add(Source, Type, Position, DisplayName), this);

        public IEnumerator GetEnumerator() => _attachments.List.Select(a => new Attachment(a, this)).ToList().GetEnumerator();
    }

    public partial class Attachment
    {
        private readonly RDOAttachment _attachment;

        internal Attachment(RDOAttachment attachment, Attachments parent)
        {
            _attachment = attachment;
            Parent = parent;
        }

        public object Parent { get; }

        public string FileName => _attachment.FileName;

        public string DisplayName => _attachment.DisplayName;

        public int Size => _attachment.Size;

        public PropertyAccessor PropertyAccessor => new PropertyAccessor(t => _attachment.Fields[t], (t, v) => _attachment.Fields[t] = v);
    }
}
