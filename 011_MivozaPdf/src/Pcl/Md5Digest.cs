using System.Security.Cryptography;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// MD5 digest used to compute the keys of the standard security handler.
    /// </summary>
    internal class Md5Digest
    {
        private readonly MD5 md5 = MD5.Create();

        internal byte[] ComputeHash(byte[] data)
        {
            return this.md5.ComputeHash(data);
        }

        internal void Reset()
        {
            this.md5.Initialize();
        }
    }
}
