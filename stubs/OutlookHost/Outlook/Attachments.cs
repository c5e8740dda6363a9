// Stand-in for Outlook's attachments (Attachments, Attachment): views of the message's attachments. An
// attachment added to an item raises the item's AttachmentAdd for its connected event sinks, as in Outlook.
using System;
using System.Collections;
using System.IO;
using System.Linq;
using AddinExpress.MSO;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class Attachments : IEnumerable
    {
        private readonly RDOAttachments _attachments;
        private readonly object _item;

        internal Attachments(RDOAttachments attachments, object item)
        {
            _attachments = attachments;
            _item = item;
        }

        public int Count => _attachments.Count;

        /// <summary>The attachment at a 1-based position.</summary>
        public Attachment this[object Index] => new Attachment(_attachments[Index], _item);

        /// <summary>Attaches a file to the item: the item's AttachmentAdd follows.</summary>
        public Attachment Add(object Source, object Type = null, object Position = null, object DisplayName = null)
        {
            var attachment = new Attachment(_attachments.Add(Source, Type, Position, DisplayName), _item);
            foreach (var sink in ADXOutlookItemEvents.SinksOf(_item))
            {
                sink.ProcessAttachmentAdd(attachment);
            }
            return attachment;
        }

        public IEnumerator GetEnumerator() => _attachments.List.Select(a => new Attachment(a, _item)).ToList().GetEnumerator();
    }

    public partial class Attachment
    {
        private readonly RDOAttachment _attachment;
        private string _temporaryFilePath;

        internal Attachment(RDOAttachment attachment, object item)
        {
            _attachment = attachment;
            Parent = item;
        }

        /// <summary>The item the attachment belongs to.</summary>
        public object Parent { get; }

        /// <summary>The attached file written to a temporary folder of its own (once), under its file name.</summary>
        public string GetTemporaryFilePath()
        {
            if (_temporaryFilePath == null)
            {
                var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Outlook Temp", Guid.NewGuid().ToString("N")));
                _temporaryFilePath = Path.Combine(folder.FullName, _attachment.FileName);
                File.WriteAllBytes(_temporaryFilePath, _attachment.AsArray);
            }
            return _temporaryFilePath;
        }

        public string FileName => _attachment.FileName;

        public string DisplayName => _attachment.DisplayName;

        public int Size => _attachment.Size;

        public PropertyAccessor PropertyAccessor => new PropertyAccessor(t => _attachment.Fields[t], (t, v) => _attachment.Fields[t] = v);
    }
}
