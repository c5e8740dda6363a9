/*
 * Recognises the compound binary format by an eight-byte signature at offset 0, either as a link
 * in the identifier chain or alone through CheckType.
 */
using ElveNix.Identification.Matchers;

namespace ElveNix.Identification.Identifiers
{
    /// <summary>
    /// This represents the legacy Office formats. Should match docs, xls and ppt files
    /// </summary>
    public class CompoundBinaryIdentifier : FileTypeIdentifier, IFileTypeChecker
    {
        ExactByteMatcher signatureMatcher = new ExactByteMatcher(new byte[] { 0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1 }, startIndex: 0);

        public CompoundBinaryIdentifier(IFileTypeIdentifier nextFileTypeIdentifier = null) : base(nextFileTypeIdentifier) { }

        public override FileNameExtension FileType => FileNameExtension.CompoundBinary;

        public bool CheckType(IO.Attachment attachment)
        {
            // Calls TryToIdentify directly, bypassing Identify, so it neither records a type nor
            // consults the next link.
            return TryToIdentify(null, attachment);
        }

        protected override bool TryToIdentify(IScannedDataBuilder responseBuilder, IO.Attachment attachment)
        {
            // Attachments shorter than eight bytes fail, because reading past the end returns -1.
            return signatureMatcher.Matches(attachment.Bytes, resetPosition: true);
        }
    }
}
