/*
 * Recognises RTF data by a six-byte signature at offset 0, either as a chain link or alone through
 * CheckType.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    public class RTFIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        ExactByteMatcher signatureMatcher = new ExactByteMatcher(new byte[] { 0x7B, 0x5C, 0x72, 0x74, 0x66, 0x31 }, startIndex: 0);

        public RTFIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.Rtf;

        public bool CheckType(IO.Attachment attachment)
        {
            // Bypasses Identify, so no type is recorded on any builder and no next link is tried.
            return TryToIdentify(null, attachment);
        }

        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            // Input of fewer than six bytes always fails.
            return signatureMatcher.Matches(attachment.Bytes, resetPosition: true);
        }
    }
}
