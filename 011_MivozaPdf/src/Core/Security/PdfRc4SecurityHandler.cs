using System;

namespace Mivoza.Pdf.Core.Security
{
    /// <summary>
    /// Standard security handler with RC4 encryption (40 or 128 bit keys).
    /// </summary>
    public class PdfRc4SecurityHandler : PdfStandardSecurityHandler
    {
        internal override byte[] Encrypt(byte[] data, int objectNumber, int generationNumber)
        {
            if (data == null)
            {
                return data;
            }

            // RC4 is symmetric: encrypting and decrypting are the same step.
            byte[] key = this.GetObjectEncryptionKey(objectNumber, generationNumber, null);
            byte[] result = new byte[data.Length];
            this.SetupRC4(key, 0, key.Length);
            this.EncryptRC4(data, 0, data.Length, result);
            return result;
        }

        internal override byte[] Decrypt(byte[] data, int objectNumber, int generationNumber)
        {
            return this.Encrypt(data, objectNumber, generationNumber);
        }
    }
}
