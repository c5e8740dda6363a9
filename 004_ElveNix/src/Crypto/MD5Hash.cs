/*
 * Computes MD5 over a byte array, using a fresh algorithm instance per call that is disposed
 * afterwards, and gives 32 hex digits.
 */
using System.Security.Cryptography;

namespace ElveNix.Crypto
{
    public class MD5Hash : Hash
    {
        public override string TryComputeHash(byte[] buffer)
        {
            using(MD5 md5 = MD5.Create())
            {
                byte[] hashBytes = md5.ComputeHash(buffer);
                return this.HashBytesToString(hashBytes);
            }
        }
    }
}
