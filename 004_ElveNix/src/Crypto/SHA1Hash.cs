/*
 * Computes SHA-1 over a byte array with a new, disposed algorithm instance per call, giving 40
 * lowercase hex digits.
 */
using System.Security.Cryptography;

namespace ElveNix.Crypto
{
    public class SHA1Hash : Hash
    {
        public override string TryComputeHash(byte[] buffer)
        {
            using (SHA1 sha = SHA1.Create())
            {
                byte[] hashBytes = sha.ComputeHash(buffer);
                return this.HashBytesToString(hashBytes);
            }
        }
    }
}
