/*
 * Catch-all link whose test always succeeds, so when placed last it guarantees that the chain ends
 * with FileNameExtension.Unsupported recorded.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    public class UnsupportedIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        public UnsupportedIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.Unsupported;

        public bool CheckType(IO.Attachment attachment)
        {
            return TryToIdentify(null, attachment);
        }

        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            // Any link placed after this one is never reached.
            return true;
        }
    }
}
