/*
 * Recognises TAR archives by either of two eight-byte markers at offset 257, testing the POSIX
 * form before the GNU form. It works as a chain link or alone through CheckType.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    public class TARIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        //0x75, 0x73, 0x74, 0x61, 0x72, 0x00, 0x30, 0x30
        // https://opensource.apple.com/source/gnutar/gnutar-6/tar/src/common.h
        ExactByteMatcher signatureMatcherPOSIX = new ExactByteMatcher(new byte[] { 0x75, 0x73, 0x74, 0x61, 0x72, 0x00, 0x30, 0x30 }, startIndex: 257);

        // 0x75, 0x73, 0x74, 0x61, 0x72, 0x20, 0x20, 0x00
        // https://opensource.apple.com/source/gnutar/gnutar-6/tar/src/common.h
        ExactByteMatcher signatureMatcherGNU = new ExactByteMatcher(new byte[] { 0x75, 0x73, 0x74, 0x61, 0x72, 0x20, 0x20, 0x00 }, startIndex: 257);

        public TARIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.Tar;

        public bool CheckType(IO.Attachment attachment)
        {
            return TryToIdentify(null, attachment);
        }

        /// <summary>
        /// Each matcher seeks to 257 on its own fresh stream, so an attachment shorter than 265
        /// bytes fails both checks, because reads past the end return -1. A match on either form
        /// reports the same Tar type.
        /// </summary>
        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            if (signatureMatcherPOSIX.Matches(attachment.Bytes, resetPosition: true)) return true;
            if (signatureMatcherGNU.Matches(attachment.Bytes, resetPosition: true)) return true;

            return false;
        }
    }
}
