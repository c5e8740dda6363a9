/*
 * Attachment hash recorded as "MD5": the 32-digit lowercase hex MD5 of the attachment bytes.
 */
using ElveNix.IO;

namespace ElveNix.Crypto
{
    public class MD5FileHash : FileHash
    {
        public override string HashType => "MD5";

        public override string TryComputeHash(Attachment attachment)
        {
            MD5Hash md5 = new MD5Hash();
            return md5.ComputeHash(attachment.Bytes);
        }
    }
}
