/*
 * Attachment hash recorded as "SHA-256": the 64-digit lowercase hex SHA-256 of the attachment
 * bytes.
 */
using ElveNix.IO;

namespace ElveNix.Crypto
{
    public class SHA256FileHash : FileHash
    {
        public override string HashType => "SHA-256";

        public override string TryComputeHash(Attachment attachment)
        {
            SHA256Hash md5 = new SHA256Hash();
            return md5.ComputeHash(attachment.Bytes);
        }
    }
}
