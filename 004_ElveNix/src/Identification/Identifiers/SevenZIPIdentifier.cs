/*
 * Recognises 7z archives by a six-byte signature at offset 0, either as a chain link or alone
 * through CheckType.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    public class SevenZIPIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        ExactByteMatcher signatureMatcher = new ExactByteMatcher(new byte[] { 0x37, 0x7A, 0xBC, 0xAF, 0x27, 0x1C }, startIndex: 0);

        public SevenZIPIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.SevenZip;

        public bool CheckType(IO.Attachment attachment)
        {
            // Bypasses Identify, so no type is recorded on any builder and no next link is tried.
            return TryToIdentify(null, attachment);
        }

        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            // Data shorter than six bytes fails, because reading past the end yields -1.
            return signatureMatcher.Matches(attachment.Bytes, resetPosition: true);
        }
    }
}
