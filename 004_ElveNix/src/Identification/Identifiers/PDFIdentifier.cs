using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    /// <summary>
    /// NOTE: PDF signature may not occur at beginning of file, and could be anywhere within the 1024 bytes
    /// </summary>
    public class PDFIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        /// <summary>
        /// The four-byte signature may begin at any offset from 0 to 1018, so it must end within
        /// the first 1022 bytes.
        /// </summary>
        RangeByteMatcher signatureMatcher = new RangeByteMatcher(new byte[] { 0x25, 0x50, 0x44, 0x46 }, startIndex: 0, maximumStartIndex: 1019);

        public PDFIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.Pdf;

        /// <summary>
        /// Standalone check with no chain and no builder.
        /// </summary>
        public bool CheckType(IO.Attachment attachment)
        {
            return TryToIdentify(null, attachment);
        }

        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            return signatureMatcher.Matches(attachment.Bytes, resetPosition: true);
        }
    }
}
