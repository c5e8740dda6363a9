/*
 * Hashes a string, optionally with a chosen text encoding, or raw bytes, and returns the hash as a
 * string.
 */
using System.Text;

namespace ElveNix.Crypto
{
    public interface IHash
    {
        string ComputeHash(string buffer);
        string ComputeHash(string buffer, Encoding encoding);
        string ComputeHash(byte[] buffer);
    }
}
