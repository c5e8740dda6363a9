/*
 * Identifies text files by file name alone, without reading any bytes, so any signature check
 * placed earlier in the chain wins first.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    public class TXTIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        public TXTIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.Txt;

        public bool CheckType(IO.Attachment attachment)
        {
            return TryToIdentify(null, attachment);
        }

        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            // A null name counts as Unsupported and so never matches.
            return (attachment.Name != null? FileNameExtension.CreateFromFileName(attachment.Name): FileNameExtension.Unsupported) == FileType;
        }
    }
}
