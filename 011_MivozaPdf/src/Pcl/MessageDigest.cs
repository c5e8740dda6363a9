namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Base of the message digests (SHA-256, SHA-384, SHA-512).
    /// </summary>
    internal abstract class MessageDigest
    {
        internal abstract byte[] DisposeLine(byte[] data, int offset, int count);

        internal byte[] DisposeLine(byte[] data)
        {
            return this.DisposeLine(data, 0, data.Length);
        }
    }
}
