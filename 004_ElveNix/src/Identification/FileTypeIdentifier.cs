/*
 * Base of a chain of identifiers: each link runs its own test on an attachment and, on failure,
 * hands the attachment to the next link.
 */
using ElveNix.IO;

namespace ElveNix.Identification
{
    public abstract class FileTypeIdentifier : IFileTypeIdentifier
    {
        IFileTypeIdentifier nextFileTypeIdentifier;
        public FileTypeIdentifier(IFileTypeIdentifier nextFileTypeIdentifier)
        {
            this.nextFileTypeIdentifier = nextFileTypeIdentifier;
        }

        public abstract FileNameExtension FileType { get; }

        /// <summary>
        /// Only the first matching link records its FileType. A null builder is tolerated, and if
        /// the chain ends with no match, the builder is left unchanged.
        /// </summary>
        public void Identify(IScannedDataBuilder responseBuilder, ElveNix.IO.Attachment attachment)
        {
            if (TryToIdentify(responseBuilder, attachment))
            {
                responseBuilder?.SetIdentifiedType(FileType);
            }
            else
            {
                nextFileTypeIdentifier?.Identify(responseBuilder, attachment);
            }
        }

        protected abstract bool TryToIdentify(IScannedDataBuilder responseBuilder, ElveNix.IO.Attachment attachment);
    }
}
