/*
 * Computes SHA-256 over a byte array, creating and disposing an algorithm instance per call; the
 * output is 64 lowercase hex digits.
 */
using System.Security.Cryptography;

namespace ElveNix.Crypto
{
    public class SHA256Hash : Hash
    {
        public override string TryComputeHash(byte[] buffer)
        {
            using (SHA256 sha256 = SHA256.Create())
            {
                byte[] hashBytes = sha256.ComputeHash(buffer);
                return this.HashBytesToString(hashBytes);
            }
        }
    }
}
