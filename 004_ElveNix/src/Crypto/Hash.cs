/*
 * Common front end for hash algorithms: strings are encoded, as ASCII by default, and then the
 * subclass hashes the bytes. HashBytesToString gives lowercase hex without separators, so bytes AB
 * 01 become "ab01".
 */
using System;
using System.Text;

namespace ElveNix.Crypto
{
    public abstract class Hash : IHash
    {
        public string ComputeHash(string buffer)
        {
            return ComputeHash(buffer, Encoding.ASCII);
        }

        public string ComputeHash(string buffer, Encoding encoding)
        {
            return ComputeHash(encoding.GetBytes(buffer));
        }

        public string ComputeHash(byte[] buffer)
        {
            return this.TryComputeHash(buffer);
        }

        protected string HashBytesToString(byte[] hashBytes)
        {
            return BitConverter.ToString(hashBytes).Replace("-", "").ToLower();
        }

        public abstract string TryComputeHash(byte[] buffer);
    }
}
