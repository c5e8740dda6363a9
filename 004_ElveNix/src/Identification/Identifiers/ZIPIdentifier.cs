/*
 * Recognises ZIP containers by any of three four-byte signatures at offset 0, either as a chain
 * link or alone through CheckType.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    /// <summary>
    /// We also treat the Open Office xml documents as Zips
    /// </summary>
    public class ZIPIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        ExactByteMatcher zipMatcher = new ExactByteMatcher(new byte[] { 0x50, 0x4B, 0x03, 0x04 }, startIndex: 0);
        ExactByteMatcher emptyZipMatcher = new ExactByteMatcher(new byte[] { 0x50, 0x4B, 0x05, 0x06 }, startIndex: 0);
        ExactByteMatcher spannedZipMatcher = new ExactByteMatcher(new byte[] { 0x50, 0x4B, 0x07, 0x08 }, startIndex: 0);

        public ZIPIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.Zip;

        public bool CheckType(IO.Attachment attachment)
        {
            return TryToIdentify(null, attachment);
        }

        /// <summary>
        /// The signatures are tried in the order zipMatcher, emptyZipMatcher, spannedZipMatcher,
        /// each on a fresh pooled stream, and the first match ends the check. Only the
        /// emptyZipMatcher case also sets FoundationCode.empty_archive, and only when a builder is
        /// supplied, so CheckType reports that match without the code.
        /// </summary>
        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            if (zipMatcher.Matches(attachment.Bytes, resetPosition: true)) return true;

            if (emptyZipMatcher.Matches(attachment.Bytes, resetPosition: true))
            {
                // This is set before Identify records the Zip type, so the builder ends up
                // carrying both.
                responseBuilder?.SetFoundationCode(IO.FoundationCode.empty_archive);
                return true;
            }

            if (spannedZipMatcher.Matches(attachment.Bytes, resetPosition: true)) return true;

            return false;
        }
    }
}
