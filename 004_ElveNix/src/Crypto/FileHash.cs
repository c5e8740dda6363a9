/*
 * Base for attachment hashes: computes the subclass's hash of an attachment and records it as
 * metadata named by HashType, with value type "Hash".
 */
using ElveNix.IO;

namespace ElveNix.Crypto
{
    public abstract class FileHash : IFileHash
    {
        public abstract string HashType { get; }

        public void ComputeHash(IScannedDataBuilder responseBuilder, Attachment attachment)
        {
            responseBuilder.AddMetaData(new MetaData(){
                Name = this.HashType,
                ValueType = "Hash",
                Value = TryComputeHash(attachment)
            });
        }

        public abstract string TryComputeHash(Attachment attachment);
    }
}
