namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Base of the message digests (SHA-256, SHA-384, SHA-512).
    /// </summary>
    internal abstract class MessageDigest
    {
        internal abstract byte[] ComputeHash(byte[] data, int offset, int count);

        internal byte[] ComputeHash(byte[] data)
        {
            return this.ComputeHash(data, 0, data.Length);
        }
    }
}
