using System.Collections.Generic;
using ElveNix.IO;

namespace ElveNix
{
    /// <summary>
    /// The result of scanning one attachment: its types, encryption, text, nested attachments,
    /// metadata, extracted data and the final code.
    /// </summary>
    public class ScannedData
    {
        public Attachment OriginalAttachment { get; set; }

        public FileNameExtension SuggestedExtension { get; set; }

        public FileNameExtension IdentifiedExtension { get; set; }

        public bool IsEncrypted { get; set; }

        public FoundationCode FoundationCode { get; set; }

        public string PlainText { get; set; }

        public List<MetaData> MetaData { get; set; }

        public List<ExtractedDataBase> ExtractedData { get; set; }

        public List<Attachment> SubAttachments { get; set; }
    }
}
