/*
 * Recognises GZIP data by a two-byte signature at offset 0, either as a chain link or alone
 * through CheckType.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    public class GZIPIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        ExactByteMatcher signatureMatcher = new ExactByteMatcher(new byte[] { 0x1F, 0x8B }, startIndex: 0);

        public GZIPIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.GZip;

        public bool CheckType(IO.Attachment attachment)
        {
            // Bypasses Identify, so no type is recorded on any builder and no next link is tried.
            return TryToIdentify(null, attachment);
        }

        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            // A one-byte or empty attachment fails, since the second read returns -1.
            return signatureMatcher.Matches(attachment.Bytes, resetPosition: true);
        }
    }
}
